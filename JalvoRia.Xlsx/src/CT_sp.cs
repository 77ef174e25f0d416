/*
 * Represents a shape in a drawing, marked as XlsxDrawType.Shape. Parsing stores the fLocksText,
 * fPublished, macro and textlink attributes and the nvSpPr, spPr, style and txBody children in
 * fields. Other attributes go to LearnAttribute and other children go to AppendDefaultNodeList.
 * For a new shape, the Create methods build each of those four children from one XlsxDrawValue.
 * Each returns the new node without storing it in this shape's fields, so the caller must do that.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_sp : XlsxBaseDrw
    {
        internal CT_nvSpPr nvSpPr;
        internal CT_spPr spPr;
        internal CT_style style;
        internal CT_txBody txBody;
		internal XlsxBaseAttr fLocksText;
		internal XlsxBaseAttr fPublished;
		internal XlsxBaseAttr macro;
		internal XlsxBaseAttr textlink;


		public CT_sp() : base() 
		{
			optionParam = XlsxDrawType.Shape;
		}
		/*!
		  　@brief CT_sp
		  	@param[in]		reader
		  					parent
		  	@retval			なし
			@new			2021/12/01
		*/
		public CT_sp(XmlReader reader, XlsxBase parent) : base()
        {
			SetParent(parent);
            GetElementData(reader);
			// Here optionParam is assigned only after GetElementData returns, whereas the
			// parameterless constructor sets it immediately.
			optionParam = XlsxDrawType.Shape;
		}

		/*!
		  @brief      DBの管理領域を開放する
		  @param[in]  disposing(入力)
		  @retval     なし
		  @new        2021/11/08
		*/
		protected override void Dispose(bool disposing)
		{
			if (!disposed){
				if (disposing) {
					nvSpPr = null;
					spPr = null;
					style = null;
					txBody = null;
				}
			}
			base.Dispose(disposing);
		}
        /*!
		  　@brief Elementからデータを取得する
		  	@param[in]		reader
		  	@retval			なし
			@new			2021/12/01
		*/
        internal override bool GetElementData(XmlReader reader)
        {
			//元のノード名を覚えておく.(出力に利用する)
			SetOriginalNodeName(reader);

			//属性の情報を保持しておく
			if (reader.HasAttributes)
			{
				int imax = reader.AttributeCount;
				for (int i = 0; i < imax; i++)
				{
					//属性を認識.
					reader.MoveToAttribute(i);
					// Known attribute names go into their own fields; any other name is recorded
					// through LearnAttribute instead.
					switch (reader.Name)
					{
						case "fLocksText": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fLocksText, reader); break;
						case "fPublished": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fPublished, reader); break;
						case "macro"     : GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref macro, reader); break;
						case "textlink"  : GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref textlink, reader); break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				
				//属性を認識したので、元のノードに戻る.
				reader.MoveToElement();
			}

			//要素を持たないタグの場合はここで終了.
			if (reader.IsEmptyElement)
            {
				return true;
            }


			//必要なデータはElementに格納されている.
			while (reader.Read())
			{
				// The loop ends at the first end tag it meets. That tag is this shape's own only
				// if every child handler has read through its child's end tag.
				if (reader.NodeType == XmlNodeType.EndElement)
					break;
				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "xdr:nvSpPr": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_nvSpPr>(ref nvSpPr, reader); break;
						case "xdr:spPr"  : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_spPr>(ref spPr, reader); break;
						case "xdr:style" : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_style>(ref style, reader); break;
						case "xdr:txBody": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_txBody>(ref txBody, reader); break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}

			return true;
        }


		/// <summary>
		/// The non-visual properties get cNvPr first and then cNvSpPr, both created by the new
		/// node.
		/// </summary>
		internal CT_nvSpPr CreateNvSpPr(string tagName, XlsxDrawValue drawValue)
        {
			var objNvSpPr = new CT_nvSpPr();
			objNvSpPr.SetParent(this, tagName);
			AppendDefaultNodeList(null, objNvSpPr);

			objNvSpPr.cNvPr   = objNvSpPr.CreateCNvPr("xdr:cNvPr", drawValue);
			objNvSpPr.cNvSpPr = objNvSpPr.CreateCNvSpPr("xdr:cNvSpPr", drawValue);

			SetModify();
			return objNvSpPr;
        }

		internal CT_spPr CreateSpPr(string tagName, XlsxDrawValue drawValue)
        {
			var objSpPr = new CT_spPr();
			objSpPr.SetParent(this, tagName);
			AppendDefaultNodeList(null, objSpPr);

			objSpPr.xfrm     = objSpPr.CreateXfrm("a:xfrm", drawValue);
            objSpPr.prstGeom = objSpPr.CreatePrstGeom("a:prstGeom", drawValue);

            // The fill is one or the other: with isNoFill set a noFill child is made, otherwise a
            // solidFill child. The outline (ln) is created in both cases, after the fill.
            if (drawValue.isNoFill)
            {
                objSpPr.noFill = objSpPr.CreateNoFill("a:noFill", drawValue);
            }
            else
            {
                objSpPr.solidFill = objSpPr.CreateSolidFill("a:solidFill", drawValue);
            }

            objSpPr.ln = objSpPr.CreateLn("a:ln", drawValue);

            SetModify();
            return objSpPr;
        }

		internal CT_txBody CreateTxBody(string tagName, XlsxDrawValue drawValue)
        {
			var objTxBody = new CT_txBody();
			objTxBody.SetParent(this, tagName);
			AppendDefaultNodeList(null, objTxBody);

			// Body properties, list style and one paragraph are built in that order. The paragraph
			// is added by CreateP as a child and is not kept in a field here.
			objTxBody.bodyPr   = objTxBody.CreateBodyPr("a:bodyPr", drawValue);
			objTxBody.lstStyle = objTxBody.CreateLstStyle("a:lstStyle", drawValue);
			objTxBody.CreateP("a:p", drawValue);

			SetModify();
			return objTxBody;
        }

		internal CT_style CreateStyle(string tagName, XlsxDrawValue drawValue)
        {
			var objStyle = new CT_style();
			objStyle.SetParent(this, tagName);
			AppendDefaultNodeList(null, objStyle);

			objStyle.lnRef     = objStyle.CreateLnRef("a:lnRef", drawValue);
			// lnRef, fillRef and effectRef are all built by CreateLnRef with different tag names;
			// only fontRef uses CreateFontRef.
			objStyle.fillRef   = objStyle.CreateLnRef("a:fillRef", drawValue);
			objStyle.effectRef = objStyle.CreateLnRef("a:effectRef", drawValue);
			objStyle.fontRef   = objStyle.CreateFontRef("a:fontRef", drawValue);

			SetModify();
			return objStyle;
        }
    }
}

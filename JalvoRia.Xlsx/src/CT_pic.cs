/*
 * Represents a picture element in a drawing, marked as XlsxDrawType.Picture through optionParam.
 * Parsing fills nvPicPr, blipFill and spPr from their "xdr:" children and passes any other element
 * to AppendDefaultNodeList. This parser does not set the style, Attributes or fPublished fields.
 * For a new picture, CreateNvPicPr, CreateBlipFill and CreateSpPr each build one child under this
 * node from the same XlsxDrawValue, going down through the child classes' own Create methods.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_pic : XlsxBaseDrw
	{
        internal CT_nvPicPr nvPicPr;
        internal CT_blipFill blipFill;
        internal CT_spPr spPr;
        internal CT_style style;
        internal XlsxBaseAttr Attributes;
        internal XlsxBaseAttr fPublished;

		public CT_pic() : base() 
		{
			optionParam = XlsxDrawType.Picture;
		}

		/*!
		  　@brief CT_pic
		  	@param[in]		reader
		  					parent
		  	@retval			なし
			@new			2021/11/26
		*/
		public CT_pic(XmlReader reader, XlsxBase parent) : base()
        {
			// optionParam is assigned before parsing, so it already holds the picture type while
			// GetElementData runs.
			optionParam = XlsxDrawType.Picture;
			SetParent(parent);
            GetElementData(reader);
        }

		/*!
		  @brief      DBの管理領域を開放する
		  @param[in]  disposing(入力)
		  @retval     なし
		  @new        2021/11/08
		*/
		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing) {
					blipFill = null;
					nvPicPr = null;
					spPr = null;
					style = null;
				}
			}
			base.Dispose(disposing);
		}

        /*!
		  　@brief Elementからデータを取得する
		  	@param[in]		reader
		  	@retval			なし
			@new			2021/11/26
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
					LearnAttribute(reader.Name, reader.Value);
				}
				//属性を認識したので、元のノードに戻る.
				reader.MoveToElement();
			}

			//要素を持たないタグの場合はここで終了.
			if (reader.IsEmptyElement)
            {
				// A self-closing picture element has no children, so all three child fields stay
				// null.
				return true;
            }

			//必要なデータはElementに格納されている.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;
				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "xdr:nvPicPr"  : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_nvPicPr>(ref nvPicPr, reader); break;
						case "xdr:blipFill" : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_blipFill>(ref blipFill, reader); break;
						case "xdr:spPr"     : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_spPr>(ref spPr, reader); break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
        }


		/// <summary>
		/// Returns the new node without assigning it to nvPicPr; the caller has to store it.
		/// </summary>
		internal CT_nvPicPr CreateNvPicPr(string tagName, XlsxDrawValue drawValue)
        {
			var objNvPicPr = new CT_nvPicPr();
			objNvPicPr.SetParent(this, tagName);
			AppendDefaultNodeList(null, objNvPicPr);

			objNvPicPr.cNvPr = objNvPicPr.CreateCNvPr("xdr:cNvPr", drawValue);
			objNvPicPr.cNvPicPr = objNvPicPr.CreateCNvPicPr("xdr:cNvPicPr", drawValue);

			SetModify();
			return objNvPicPr;
        }

		internal CT_blipFill CreateBlipFill(string tagName, XlsxDrawValue drawValue)
        {
			var objBlipFill = new CT_blipFill();
			objBlipFill.SetParent(this, tagName);
			AppendDefaultNodeList(null, objBlipFill);

			// The blip fill gets a blip child and a stretch child, both built from drawValue.
			objBlipFill.blip = objBlipFill.CreateBlip("a:blip", drawValue);
			objBlipFill.stretch = objBlipFill.CreateStretch("a:stretch", drawValue);

			SetModify();
			return objBlipFill;
        }

		internal CT_spPr CreateSpPr(string tagName, XlsxDrawValue drawValue)
        {
			var objSpPr = new CT_spPr();
			objSpPr.SetParent(this, tagName);
			AppendDefaultNodeList(null, objSpPr);

            // A picture's shape properties get only a transform and a preset geometry; unlike
            // CT_sp.CreateSpPr, no fill or outline is added.
            objSpPr.xfrm     = objSpPr.CreateXfrm("a:xfrm", drawValue);
			objSpPr.prstGeom = objSpPr.CreatePrstGeom("a:prstGeom", drawValue);

			SetModify();
			return objSpPr;
        }
    }
}

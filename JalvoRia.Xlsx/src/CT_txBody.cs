/*
 * Represents the text body of a shape. Parsing keeps bodyPr and lstStyle in fields. Each "a:p"
 * paragraph goes through GET_ELEMNTDATA_MACRO_CHILD_ARRAY and is not held in a field, so several
 * paragraphs can be read. CT_sp.CreateTxBody builds a new body by calling CreateBodyPr,
 * CreateLstStyle and CreateP in that order, and ChangeString later sets the text of the run it
 * finds through KeepOnlyOneChild.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_txBody : XlsxBase
    {
        internal CT_bodyPr bodyPr;
        internal CT_lstStyle lstStyle;

        /*!
		  　@brief CT_txBody
		  	@param[in]		なし
		  	@retval			xlsxset
			@new			2021/09/21
		  */
        public CT_txBody()
        {
        }

        /*!
		  　@brief CT_txBody
		  	@param[in]		reader
		  					parent
		  	@retval			なし
			@new			2021/09/21
		*/
        public CT_txBody(XmlReader reader, XlsxBase parent)
        {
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
					bodyPr = null;
					lstStyle = null;
				}
			}
			base.Dispose(disposing);
		}

		/*!
		  　@brief Elementからデータを取得する
		  	@param[in]		reader
		  	@retval			なし
			@new			2021/09/21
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
						case "a:bodyPr"  : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_bodyPr>(ref bodyPr, reader); break;
						case "a:p"       : GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_p>(reader); break;
						case "a:lstStyle": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lstStyle>(ref lstStyle, reader); break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}

			return true;
        }

		internal CT_p CreateP(string tagName, XlsxDrawValue drawValue)
        {
			var objP = new CT_p();
			objP.SetParent(this, tagName);
			// Unlike the other Create methods, this one attaches the paragraph with AddChild and
			// index -1 rather than AppendDefaultNodeList.
			AddChild(objP, -1, null);

            // Paragraph properties are added only when an alignment string is given; the run and
            // the end-of-paragraph properties are always added.
            if (!string.IsNullOrEmpty(drawValue.txBody.writeStringData.align))
            {
                objP.pPr = objP.CreatePPr(drawValue.txBody.writeStringData.align);
            }

			objP.CreateR("a:r", drawValue);
			objP.CreateEndParaRPr("a:endParaRPr", drawValue);

			SetModify();
			return objP;
        }

		/// <summary>
		/// The list style is created empty.
		/// </summary>
		internal CT_lstStyle CreateLstStyle(string tagName, XlsxDrawValue drawValue)
        {
			var objLstStyle = new CT_lstStyle();
			objLstStyle.SetParent(this, tagName);
			AppendDefaultNodeList(null, objLstStyle);

			SetModify();
			return objLstStyle;
        }

		internal CT_bodyPr CreateBodyPr(string tagName, XlsxDrawValue drawValue)
        {
			var objBodyPr = new CT_bodyPr();
			objBodyPr.wrap = new XlsxBaseAttr();
			objBodyPr.rtlCol = new XlsxBaseAttr();
			objBodyPr.anchor = new XlsxBaseAttr();
			objBodyPr.SetParent(this, tagName);
			AppendDefaultNodeList(null, objBodyPr);

            // vert is written only for a positive drawValue.txBody.vert; a value of 0 or less
            // leaves the attribute out.
            if (drawValue.txBody.vert > 0)
            {
                objBodyPr.vert = new XlsxBaseAttr();
                objBodyPr.vert.value = ST_TextVerticalType.GetName(drawValue.txBody.vert);
                objBodyPr.LearnAttribute("vert", null, objBodyPr.vert);
            }

			// wrap and rtlCol always get fixed values. anchor falls back to "t" when
			// drawValue.txBody.anchor is 0 or less; otherwise ST_TextAnchoringType.GetName
			// supplies the name.
			objBodyPr.wrap.value   = "square";
			objBodyPr.rtlCol.value = "0";

            objBodyPr.anchor.value = (drawValue.txBody.anchor <= 0) ? "t" : ST_TextAnchoringType.GetName(drawValue.txBody.anchor);

			objBodyPr.LearnAttribute("wrap",   null, objBodyPr.wrap);
			objBodyPr.LearnAttribute("rtlCol", null, objBodyPr.rtlCol);
			objBodyPr.LearnAttribute("anchor", null, objBodyPr.anchor);
			SetModify();
			return objBodyPr;
        }

        /// <summary>
        /// Returns false only when no "a:p" child is found. If there is a paragraph but no "a:r"
        /// run, or the run has no t, nothing changes and the result is still true.
        /// </summary>
        internal bool ChangeString(string newString)
        {
            var pP = (CT_p)KeepOnlyOneChild("a:p");
            if (pP == null)
            {
                return false;
            }
            var pR = (CT_r)pP.KeepOnlyOneChild("a:r");
            if (pR != null && pR.t != null)
            {
                // The new text is written as the node value of the run's t element.
                pR.t.nodeValue = newString;
            }
            return true;
        }
    }
}

/*
 * Holds the non-visual properties of a drawing shape. While reading, xdr:cNvPr and xdr:cNvSpPr
 * become typed children and anything else is kept for writing back. CreateCNvPr and CreateCNvSpPr
 * build those two children for a new shape, register their attributes with LearnAttribute and mark
 * the tree modified. Dispose drops the two references before the base cleanup.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_nvSpPr : XlsxBase
    {
        internal CT_cNvPr cNvPr;
        internal CT_cNvSpPr cNvSpPr;

        /*!
		  　@brief CT_nvSpPr
		  	@param[in]		なし
		  	@retval			xlsxset
			@new			2021/11/26
		  */
        public CT_nvSpPr()
        {
        }

        /*!
		  　@brief CT_nvSpPr
		  	@param[in]		reader
		  					parent
		  	@retval			なし
			@new			2021/103/01
		*/
        public CT_nvSpPr(XmlReader reader, XlsxBase parent)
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
				// The references are cleared only on an explicit dispose; the base Dispose call
				// runs in every case.
				if (disposing) {
					cNvPr = null;
					cNvSpPr = null;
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
						// Matching uses the prefixed names, so an element with another prefix
						// falls to the default branch and is only preserved.
						case "xdr:cNvPr": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cNvPr>(ref cNvPr, reader); break;
						case "xdr:cNvSpPr": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cNvSpPr>(ref cNvSpPr, reader); break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}

			return true;
        }

		internal CT_cNvPr CreateCNvPr(string tagName, XlsxDrawValue drawValue)
        {
			var objCNvPr = new CT_cNvPr();
            objCNvPr.id = new XlsxBaseAttr();
            objCNvPr.name = new XlsxBaseAttr();
            objCNvPr.descr = new XlsxBaseAttr();
			objCNvPr.SetParent(this, tagName);
			AppendDefaultNodeList(null, objCNvPr);

            // The new element gets id "0", which makes its name "図 0", and a fixed descr. Each
            // attribute object is created, given its value and then registered through
            // LearnAttribute.
            objCNvPr.id.value = "0";
            objCNvPr.name.value = "図 " + objCNvPr.id.value;
            objCNvPr.descr.value = "NoName.jpg";
            objCNvPr.LearnAttribute("id",    null, objCNvPr.id);
            objCNvPr.LearnAttribute("name",  null, objCNvPr.name);
            objCNvPr.LearnAttribute("descr", null, objCNvPr.descr);

			SetModify();
			return objCNvPr;
        }

        internal CT_cNvSpPr CreateCNvSpPr(string tagName, XlsxDrawValue drawValue)
        {
			var objCNvSpPr = new CT_cNvSpPr();
            objCNvSpPr.txBox = new XlsxBaseAttr();
			objCNvSpPr.SetParent(this, tagName);
			AppendDefaultNodeList(null, objCNvSpPr);

            // txBox is "1" for a text box and an empty string otherwise. The attribute is
            // registered in both cases.
            objCNvSpPr.txBox.value = drawValue.isTextBox ? "1" : "";
            objCNvSpPr.LearnAttribute("txBox", null, objCNvSpPr.txBox);

			SetModify();
			return objCNvSpPr;
        }
    }
}

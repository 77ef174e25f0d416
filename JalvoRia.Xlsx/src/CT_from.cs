/*
 * Reads a drawing anchor point made of xdr:col, xdr:colOff, xdr:row and xdr:rowOff child elements
 * and keeps each one as a child node. Once the whole element is read, their text is copied into
 * drawRect as integers. CreateChild makes an empty integer child for code that builds a new
 * anchor.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_from : XlsxBase
    {
        internal CT_COMMON_has_int_only col;
        internal CT_COMMON_has_int_only colOff;
        internal CT_COMMON_has_int_only row;
        internal CT_COMMON_has_int_only rowOff;

        XlsxDrawRect drawRect = new XlsxDrawRect();


        /*!
		  　@brief CT_from
		  	@param[in]		なし
		  	@retval			xlsxset
			@new			2021/12/03
		  */
        public CT_from()
        {
        }

        /*!
		  　@brief CT_from
		  	@param[in]		reader
		  					parent
		  	@retval			なし
			@new			2021/12/03
		*/
        public CT_from(XmlReader reader, XlsxBase parent)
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
			if (!disposed && disposing)
			{
				col = null;
				colOff = null;
				row = null;
				rowOff = null;
			}
			base.Dispose(disposing);
		}

        /*!
		  　@brief Elementからデータを取得する
		  	@param[in]		reader
		  	@retval			なし
			@new			2021/12/03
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
					//マクロ定義: 文字列要素
					switch (reader.Name)
					{
						// Names are matched with their prefix exactly as written, so the same
						// elements under any prefix other than xdr go to the default node list.
						case "xdr:col"   : GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref col, reader); break;
						case "xdr:colOff": GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref colOff, reader); break;
						case "xdr:row"   : GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref row, reader); break;
						case "xdr:rowOff": GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref rowOff, reader); break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			// A missing child gives null, and int.TryParse of null or of non-numeric text stores
			// 0, so absent parts read as 0.
			int.TryParse(col?.nodeValue, out drawRect.col);
			int.TryParse(colOff?.nodeValue, out drawRect.colOff);
			int.TryParse(row?.nodeValue, out drawRect.row);
			int.TryParse(rowOff?.nodeValue, out drawRect.rowOff);
			return true;
		}

		internal CT_COMMON_has_int_only CreateChild(string tagName)
        {
			// The new child is added to the default node list but not to col, colOff, row or
			// rowOff; the caller assigns it to the matching field.
			var objNew = new CT_COMMON_has_int_only();
			objNew.SetParent(this, tagName);
			AppendDefaultNodeList(null, objNew);
			return objNew;
		}

	}
}

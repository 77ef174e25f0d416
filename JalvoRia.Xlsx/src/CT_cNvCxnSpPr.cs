using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_cNvCxnSpPr : XlsxBase
    {
        /*!
		  　@brief CT_cNvCxnSpPr
		  	@param[in]		なし
		  	@retval			xlsxset
			@new			2021/09/14
		*/
        public CT_cNvCxnSpPr()
        {
        }

        /*!
		  　@brief CT_cNvCxnSpPr
		  	@param[in]		reader
		  					parent
		  	@retval			なし
			@new			2021/09/14
		*/
        public CT_cNvCxnSpPr(XmlReader reader, XlsxBase parent)
        {
			SetParent(parent);
            GetElementData(reader);
        }

		/*!
		  @brief      DBの管理領域をありません
		  @param[in]  disposing(入力)
		  @retval     なし
		  @new        2021/11/08
		*/
		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);
		}

		/*!
		  　@brief Elementからデータを取得する
		  	@param[in]		reader
		  	@retval			false(失敗)
		  					true(成功)
			@new			2021/10/22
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

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;
				if (reader.NodeType == XmlNodeType.Element)
				{
					AppendDefaultNodeList(reader);
				}
			}
			return true;
		}
	}
}

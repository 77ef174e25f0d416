/*
 * Reads a text element and stores its content in nodeValue after passing it through
 * XlsxShared.SetControlString. All attributes are kept through LearnAttribute, a self-closing
 * element leaves nodeValue untouched, and reading stops at the first end tag at this level.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	#region CT_t
	// ECMA-376_2006(ja-JP).pdf P[-1558]
	// CT_t string型
	// auxA
	//		属性なし
	//		値 string Jp[-191]

	//
	/***
	<t>string</t> string_value の Element 要素で、'TEXT' を Cell に入れたい場合
	***/

	internal class CT_t : XlsxBase
	{
		//	オーバーライドメソッド
		#region public CT_t()	コントラクタ
		public CT_t() { }
		#endregion
		#region public CT_t(System.Xml.XmlReader reader, XlsxBase parent)	コンストラクタ
		/// <summary>
		/// The parent is linked first, and then the text is read at once from the reader's
		/// position.
		/// </summary>
		public CT_t(System.Xml.XmlReader reader, XlsxBase parent)
        {
			this.SetParent(parent, null);
			this.GetElementData(reader);
		}
		#endregion

		#region internal override bool GetElementData(System.Xml.XmlReader reader)	要素データ取得
		/// <summary>
		/// 要素データ取得
		///		ｻﾌﾞ木構造データを取得する。自分の'.Element'要素部分から読み取り開始する。
		/// </summary>
		/// <param name="reader">読み込みｽﾄﾘｰﾑの現在位置は自分の'.Element'要素部分</param>
		/// <returns>true で成功</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// 要素名ｲﾝｽﾀﾝｽに保存
			this.SetOriginalNodeName(reader);

			// 属性取得
			if (reader.HasAttributes == true)
			{
				int cnt = reader.AttributeCount;
				for (int i = 0; i < cnt; i++)
				{
					reader.MoveToAttribute(i);

					switch (reader.Name)
					{
						default:
							// 上記で扱わなかった属性を記憶する。
							this.LearnAttribute(reader.Name, reader.Value, null, false);
							break;
					}
				}
				reader.MoveToElement();
			}

			// 終了要素か空要素なら終る
			if (reader.IsEmptyElement == true)
			{
				// 自分は空要素タグで記述されているので処理完了
				return (true);
			}

			// 子ノード取得
			while (reader.Read())
			{
				// 終了要素なら終る
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
				{
					break;
				}
				// textなら処理開始
				else if(reader.NodeType == System.Xml.XmlNodeType.Text || reader.NodeType == System.Xml.XmlNodeType.Whitespace
					 || reader.NodeType == System.Xml.XmlNodeType.SignificantWhitespace )
                {
					// Text, whitespace and significant-whitespace nodes are all taken, so a value
					// made only of spaces is kept. Each such node replaces nodeValue rather than
					// appending to it, so only the last one remains.
					this.nodeValue = XlsxShared.SetControlString(reader.Value);
				}
			}

			return (true);
		}
		#endregion
	}

	#endregion
}

/*
 * Reads a properties element. All of its attributes are kept through LearnAttribute, each property
 * child is collected as a CT_property through the child-array helper, and any other child element
 * goes to the default node list. Reading stops at the first end tag at this level, or at once for
 * a self-closing element. Writing is handed entirely to SetDefaultElementData with the given
 * entry.
 */
namespace JalvoRia.Xlsx
{
	#region CT_Properties
	// ECMA-376_2006(ja-JP).pdf P[-1851]
	// CT_Properties 複合型
	// extA
	//		property	0..∞
	// attr
	//		xmlns:vt

	// 	property要素  ECMA-376_2006(ja-JP).pdf P[-1254],P[-1888]
	// 	vt  ECMA-376_2006(ja-JP).pdf P[-1986]

	internal class CT_Properties : XlsxBase
	{
		//	オーバーライドメソッド
		#region public CT_Properties()	コントラクタ
		public CT_Properties()
		{
		}
		#endregion
		#region public CT_Properties(System.Xml.XmlReader reader)	コンストラクタ
		public CT_Properties(System.Xml.XmlReader reader, XlsxBase parent)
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

					// No attribute has its own field here, so the switch has only the default
					// branch.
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
					// The loop ends at the first EndElement it meets. This requires each child
					// handler to leave the reader on its own child's last node, or an inner end
					// tag would end this loop early.
					break;
				}

				// Elementなら処理開始
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "property":
							// この要素をｸﾞﾛｰﾊﾞﾙClass変数に取り込む
							base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_property>(reader);
							break;

						default:
							// この要素を子要素として載せていく
							base.AppendDefaultNodeList(reader);
							break;
					}
				}
			}

			return (true);
		}
		#endregion
		#region internal bool SetElementData(XlsxXml xml, string namespaceURI)	要素データ書き込み
		/// <summary>
		/// 要素データ書き込み
		/// </summary>
		internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{
			// DefaultのElementData書き込みを呼ぶ 
			return (this.SetDefaultElementData(entry, xml, namespaceURI));
		}
		#endregion

	}

	#endregion
}

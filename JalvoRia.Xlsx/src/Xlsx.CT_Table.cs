/*
 * Reads a table definition element. The reader constructor, whose parent argument may be left
 * null, links the node and parses at once. Seven named attributes fill their fields and any other
 * attribute is kept through LearnAttribute. autoFilter and tableColumns children become typed
 * child nodes, and other children go to the default node list. Writing goes through
 * SetDefaultElementDataOnMemory, unlike the types and properties parts, which call
 * SetDefaultElementData.
 */
namespace JalvoRia.Xlsx
{
	#region CT_Table
	// ECMA-376_2006(ja-JP).pdf P[-2727] 
	// CT_Table	SpreadsheetML テーブル定義。
	// attr
	// 	id		テーブルを識別する ID。テーブルには、テーブルのコレクション (ブックごと) と一意の ID が含まれています。
	//		要素は、それを含む要素内に一意です。この値は、リレーションシップの要求および参照に使用されるリレーションシップ ID と同じです。
	//		他のリレーションシップ ID とは一致しない新しい関係を要求する必要があります。
	// 
	// 	name	省略可能　テーブルの名前。
	// 	displayName	必須属性 テーブルの表示名。テーブルのコレクションの場所、このテーブルの名前は、一意である必要があります。
	// 	ref	必須属性 "a1:z9" のように記入そう 
	// 	totalsRowShown	Table has a totals row.
	// 	headerRowCount
	// 	totalsRowCount
	// 　
	// element
	// 	autoFilter	0..1　テーブルのAutoFilter (AutoFilter) の設定。
	// 	tableColumns -　全てのﾃｰﾌﾞﾙ﨑の定義

	internal class CT_table : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr id;
		internal XlsxBaseAttr name;
		internal XlsxBaseAttr displayName;
		/// <summary>
		/// Holds the ref attribute; the field cannot be named ref because that is a C# keyword.
		/// </summary>
		internal XlsxBaseAttr reference;
		internal XlsxBaseAttr totalsRowShown;
		internal XlsxBaseAttr headerRowCount;
		internal XlsxBaseAttr totalsRowCount;

		//==============================
		// element要素
		internal CT_autoFilter autoFilter;
		/// <summary>
		/// Each is filled only when the matching child element is present and stays null otherwise,
		/// so code reading these fields must check for null.
		/// </summary>
		internal CT_tableColumns tableColumns;

		//	オーバーライドメソッド
		#region public CT_table()	コントラクタ
		public CT_table()
		{
		}
		#endregion
		#region public CT_table(System.Xml.XmlReader reader)	コンストラクタ
		public CT_table(System.Xml.XmlReader reader, XlsxBase parent = null)
		{
			this.SetParent(parent, null);
			this.GetElementData(reader);
		}
		#endregion
		#region protected override void Dispose(bool disposing)	デストラクタ
		protected override void Dispose(bool disposing)
		{
			// The disposed guard limits the clearing to the first call, and only an explicit
			// Dispose (disposing true) clears the fields. base.Dispose is called in every case.
			if (!disposed)
			{
				if (disposing)
				{
					// ｻﾞしたい処理
					this.autoFilter = null;
					this.tableColumns = null;
				}
			}
			base.Dispose(disposing);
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
						case "id":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.id, reader);
							break;

						case "name":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.name, reader);
							break;

						case "displayName":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.displayName, reader);
							break;

						case "ref":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.reference, reader);
							break;

						case "totalsRowShown":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.totalsRowShown, reader);
							break;

						case "headerRowCount":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.headerRowCount, reader);
							break;

						case "totalsRowCount":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.totalsRowCount, reader);
							break;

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
					// Reading ends at the first EndElement at this level. For a self-closing table
					// the method has already returned, so the reader is never advanced past it.
					break;
				}

				// Elementなら処理開始
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "autoFilter":
							// A present autoFilter is read into its own CT_autoFilter through the
							// ref argument instead of going to the default node list.
							base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_autoFilter>(ref this.autoFilter, reader);
							break;

						case "tableColumns":
							base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_tableColumns>(ref this.tableColumns, reader);
							break;

						default:
							// この要素を子要素として載せていく
							base.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			// Always returns true; parsing problems are not reported through the result.
			return (true);
		}
		#endregion

		#region internal bool SetElementData(XlsxXml xml, string namespaceURI)	要素データ書き込み
		/// <summary>
		/// 要素データ書き込み
		/// </summary>
		internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{
			//準備しておくことはない
			return (this.SetDefaultElementDataOnMemory(entry, xml, namespaceURI));
		}
		#endregion

	}
	#endregion
}

/*
 * Holds the column list of a table. The count attribute is read into its field, each tableColumn
 * child goes through the child-array helper, and other children go to the default node list. When
 * the node is marked modified, SetElementData rewrites count from GetMainChildCount before the
 * default write. An unmodified node keeps count exactly as read.
 */
namespace JalvoRia.Xlsx
{
	#region CT_TableColumns
	// ECMA-376_2006(ja-JP).pdf P[-2775] 
	// CT_TableColumns	列のコレクション。
	// attrA 
	//		count		列の数。型仕様は unsignedint
	// element
	//		tableColumn	0..∞個(テーブル内の 1 つのテーブル列)

	internal class CT_tableColumns : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr count;

		//	オーバーライドメソッド
		#region public CT_tableColumns()	コントラクタ
		public CT_tableColumns()
		{
		}
		#endregion
		#region public CT_tableColumns(System.Xml.XmlReader reader)	コンストラクタ
		public CT_tableColumns(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent, null);
			this.GetElementData(reader);
		}
		#endregion
		#region protected override void Dispose(bool disposing)	デストラクタ
		/// <summary>
		/// Nothing is released here beyond what base.Dispose does.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed)
			{
				if (disposing)
				{
					// ｻﾞしたい処理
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
						// count is stored as read and is recomputed only on write, when the node
						// is modified.
						case "count":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.count, reader);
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
					break;
				}

				// Elementなら処理開始
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "tableColumn":
							// この要素をｸﾞﾛｰﾊﾞﾙClassﾘｽﾄに取り込む
							base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_tableColumn>(reader);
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
		#region internal override bool SetElementData(XlsxXml xml, string namespaceURI)	要素データ書き込み
		/// <summary>
		/// 要素データ書き込み
		/// </summary>
		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{
			// 変更が発生したなら
			if (this.modify)
			{
				// A missing count attribute is created first so the computed value has somewhere
				// to go.
				if (this.count == null)
				{
					this.count = new XlsxBaseAttr();
				}
				// With three entries in the main child list, count becomes "3".
				this.count.value = this.GetMainChildCount().ToString();
			}
			// The base default writer is called whether or not a change occurred.
			return (base.SetDefaultElementData(xml, namespaceURI));
		}
		#endregion


	}
	#endregion
}

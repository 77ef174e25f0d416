namespace JalvoRia.Xlsx
{
	#region CT_TableColumn
	// ECMA-376_2006(ja-JP).pdf P[-2777] 
	// CT_TableColumn	テーブル内の 1 つのテーブル列。
	// attr
	//		id		テーブルに一意になるように列に割り当てます ID。 列が含まれていますこの ID は、テーブルから 1 までの列のインデックスに順番に割り当てられます。
	//				型仕様は unsignedInt
	//		name	任意ＴＮ型(StringJp[-192])
	//		uniqueName
	//		totalsRowFunction任意　ST_TotalsRowFunction2007
	//		totalsRowLabel	任意　ST_Xstring
	// 
	// extB
	//		ExtensionList

	internal class CT_tableColumn : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr id;
		internal XlsxBaseAttr name;

		public CT_tableColumn()
		{
		}
		public CT_tableColumn(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent, null);
			this.GetElementData(reader);
		}
		#region protected override void Dispose(bool disposing)	デストラクタ
		protected override void Dispose(bool disposing)
		{
			if (!disposed)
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
			SetOriginalNodeName(reader);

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
					// この要素を子要素として載せていく
					base.AppendDefaultNodeList(reader);
				}
			}
			return (true);
		}
		#endregion
	}
	#endregion
}

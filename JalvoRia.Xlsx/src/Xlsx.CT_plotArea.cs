namespace JalvoRia.Xlsx
{
	#region CT_PlotArea
	// X-12.2.1.29 4 PLOTAREA
	// ECMA-376_2006(ja-JP).pdf P[-913] 
	// CT_PlotArea	PlotArea  ChartMLの通過記載方式
	// attr 
	//		xmlns:c	なし	プラグインの有無にかかわらす必ず記載
	//		xmlns:a	なし	プラグインの有無にかかわらす必ず記載
	//		xmlns:r	なし	プラグインの有無にかかわらす必ず記載
	// extA
	//		layout
	//		barChart(View3D,BarChartSeris)
	//		lineChart
	//		areaChart
	//		dateAx(CatAxis, ValAxis)
	//		spPr
	//		extLst

	internal class CT_plotArea : XlsxBase
	{
		//==============================
		// element要素
		internal CT_barChart barChart;

		//	オーバーライドメソッド
		#region public CT_plotArea()	コントラクタ
		public CT_plotArea()
		{
		}
		#endregion
		#region public CT_plotArea(System.Xml.XmlReader reader)	コンストラクタ
		public CT_plotArea(System.Xml.XmlReader reader, XlsxBase parent)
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

				// Elementなら処理開始
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "c:barChart":
							base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_barChart>(ref this.barChart, reader);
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
	}

	#endregion
}

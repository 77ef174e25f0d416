namespace JalvoRia.Xlsx
{
	#region CT_Chart
	// ECMA-376_2006(ja-JP).pdf  7.8 
	// CT_Chart	Chart ≪ChartMLの通過記載方式≫
	// X-12.1.4.20 6 CHART=
	// attr 
	//
	// element
	//		title			任意のTitle ECMA-376_2006(ja-JP).pdf P[-948]
	//		autoTitleDeleted
	//		plotArea		必須　PlotArea ECMA-376_2006(ja-JP).pdf P[-913]
	//		legend			任意のLegend ECMA-376_2006(ja-JP).pdf P[-1544]
	//		plotVisOnly
	//		floor			任意のFloor ECMA-376_2006(ja-JP).pdf P[-1214]
	//		extLst			任意のﾌﾟﾛｸﾞﾗﾑ拡張（Chart用）xmlns:c16r2="http://schemas.microsoft.com/office/drawing/2015/06/chart"
	//		sideWall		任意のSideWall ECMA-376_2006(ja-JP).pdf P[-910]
	//		dispBlanksAs
	//		backWall		任意のBackWall ECMA-376_2006(ja-JP).pdf P[-920]

	//	<c:chart>
	//	  <c:autoTitleDeleted val="0"/>
	//	  <c:plotArea>
	//		<c:barChart>
	//		</c:barChart>
	//	    <c:spPr>
	//	      <a:noFill/>
	//	    </c:spPr>
	//	  </c:plotArea>
	//	</c:chart>
	internal class CT_chart : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr r_id;

		//==============================
		// element要素
		internal CT_plotArea plotArea;

		//	オーバーライドメソッド
		#region public CT_chart()	コントラクタ
		public CT_chart()
		{
		}
		#endregion
		#region public CT_chart(System.Xml.XmlReader reader)	コンストラクタ
		public CT_chart(System.Xml.XmlReader reader, XlsxBase parent)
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
						case "r:id":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.r_id, reader);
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
						case "c:plotArea":
							base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_plotArea>(ref this.plotArea, reader);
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

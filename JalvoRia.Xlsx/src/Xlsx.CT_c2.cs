using System.Xml;

namespace JalvoRia.Xlsx
{
	#region CT_c2
	// ECMA-376_2006(ja-JP).pdf P[-1286] 
	// CT_CT_CalcCell	計算セル
	// attributek
	//		r		ref	必須属性　WORD_W_ST_CellRef	(W)\n参照セル
	//		s		s	省略可能　UL_W_ST_StyleID	(W)\nSTYLE-ID(W)
	//		a		array	既定値は無視の属性　XSDBool	(X)\n
	//		i		i		int_W_sheetId	(X)\nシートID 32は 0なし以降　数字
	//		l		l	既定値は無視の属性　XSDBool	(W)\nCHAIN-END
	//		t		t	既定値は無視の属性　UL_W_CellFormula	(W)\n計算式タグ
	// extB


	//17.3.1.10 c (Cell)
	//(A-1)When a string consists of characters enclosed on one side only by white space — <t>
	//	{0x0020 (White Space) | 0x000D (Carriage Return) | 0x0009 (Tab) | 0x000A (Line Feed/New line)}
	// — the XML standard requires that the application preserve the string's white space using an xml:preserve
	// directive like the one shown in the following example:	 
	// <c r="B9" t="str" vm="2">
	// <v>mystring</v>
	// </c>

	internal class CT_c2 : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr a;
		internal XlsxBaseAttr i;
		internal XlsxBaseAttr l;
		internal XlsxBaseAttr r;
		internal XlsxBaseAttr s;	// simpletype
		internal XlsxBaseAttr t;

		internal bool deleted;
		internal CT_c formulaCell;

		internal int ry;	// Y座標 計算の早くするために、r属性の文字列を数値列に変換

		internal int rx;//X座標 計算の早くするために、r属性の文字列を数値列に変換

		internal int internali;	// 数値列に変換した i属性
		internal int orgTblNo = -1;	//元のテーブルの番号

		#region public CT_c2()	コントラクタ
		public CT_c2()
		{
		}
		#endregion

		#region public CT_c2(System.Xml.XmlReader reader, XlsxBase parent)	コンストラクタ
		public CT_c2(System.Xml.XmlReader reader, XlsxBase parent)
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
						case "r":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.r, reader);
							break;

						case "s":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.s, reader);
							break;

						case "a":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.a, reader);
							break;

						case "i":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.i, reader);
							break;

						case "l":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.l, reader);
							break;

						case "t":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.t, reader);
							break;

						default:
							// 上記で扱わなかった属性を記憶する。
							this.LearnAttribute(reader.Name, reader.Value, null, false);
							break;
					}
				}
				reader.MoveToElement();
			}
			int tbl = 0;
			if (XlsxBaseAttr.IsValid(this.r) == true)
			{
				XlsxShared.A1toXY(this.r.value, ref this.rx, ref this.ry, ref tbl);
			}
			if (XlsxBaseAttr.IsValid(this.i) == true)
			{
				int.TryParse(this.i.value, out this.internali);
			}

			return (true);
		}
		#endregion


	}

	#endregion
}

/*
 * Reads one number format entry and keeps formatCode and numFmtId as attributes. After reading, it
 * also stores the id as an int and fills a NumFmtKey that pairs the id with the code text. The
 * static BuiltinNumFmt table is indexed by numFmtId, and GetBuiltinNumFmt reads from it with a
 * range guard. Unknown attributes and child elements are preserved.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 表示形式（numFmtId と formatCode）
	/// </summary>
	internal class CT_numFmt : XlsxBase
	{
		// 組み込み表示形式（numFmtId 0～58、日本語版Excelの定義。未定義は null）
		internal static readonly string[] BuiltinNumFmt = new string[]
		{
			"General",											// 0
			"0",												// 1
			"0.00",												// 2
			"#,##0",											// 3
			"#,##0.00",											// 4
			"\"¥\"#,##0;\"¥\"\\-#,##0",							// 5
			"\"¥\"#,##0;[Red]\"¥\"\\-#,##0",					// 6
			"\"¥\"#,##0.00;\"¥\"\\-#,##0.00",					// 7
			"\"¥\"#,##0.00;[Red]\"¥\"\\-#,##0.00",				// 8
			"0%",												// 9
			"0.00%",											// 10
			"0.00E+00",											// 11
			"# ?/?",											// 12
			"# ??/??",											// 13
			"yyyy/m/d",											// 14
			"d-mmm-yy",											// 15
			"d-mmm",											// 16
			"mmm-yy",											// 17
			"h:mm AM/PM",										// 18
			"h:mm:ss AM/PM",									// 19
			"h:mm",												// 20
			"h:mm:ss",											// 21
			"yyyy/m/d h:mm",									// 22
			null, null, null, null,								// 23-26
			"[$-411]ge.m.d",									// 27
			"[$-411]ggge\"年\"m\"月\"d\"日\"",					// 28
			"[$-411]ggge\"年\"m\"月\"d\"日\"",					// 29
			"m/d/yy",											// 30
			"yyyy\"年\"m\"月\"d\"日\"",							// 31
			"h\"時\"mm\"分\"",									// 32
			"h\"時\"mm\"分\"ss\"秒\"",							// 33
			"yyyy\"年\"m\"月\"",								// 34
			"m\"月\"d\"日\"",									// 35
			"[$-411]ge.m.d",									// 36
			"#,##0;-#,##0",										// 37
			"#,##0;[Red]-#,##0",								// 38
			"#,##0.00;-#,##0.00",								// 39
			"#,##0.00;[Red]-#,##0.00",							// 40
			"_ * #,##0_ ;_ * \\-#,##0_ ;_ * \"-\"_ ;_ @_ ",		// 41
			"_ \"¥\"* #,##0_ ;_ \"¥\"* \\-#,##0_ ;_ \"¥\"* \"-\"_ ;_ @_ ",		// 42
			"_ * #,##0.00_ ;_ * \\-#,##0.00_ ;_ * \"-\"??_ ;_ @_ ",		// 43
			"_ \"¥\"* #,##0.00_ ;_ \"¥\"* \\-#,##0.00_ ;_ \"¥\"* \"-\"??_ ;_ @_ ",	// 44
			"mm:ss",											// 45
			"[h]:mm:ss",										// 46
			"mm:ss.0",											// 47
			"##0.0E+0",											// 48
			"@",												// 49
			"[$-411]ge.m.d",									// 50
			"[$-411]ggge\"年\"m\"月\"d\"日\"",					// 51
			"yyyy\"年\"m\"月\"",								// 52
			"m\"月\"d\"日\"",									// 53
			"[$-411]ggge\"年\"m\"月\"d\"日\"",					// 54
			"yyyy\"年\"m\"月\"",								// 55
			"m\"月\"d\"日\"",									// 56
			"[$-411]ge.m.d",									// 57
			"[$-411]ggge\"年\"m\"月\"d\"日\"",					// 58
		};

		// c_AttributeMember
		internal XlsxBaseAttr formatCode;
		internal XlsxBaseAttr numFmtId;

		/// <summary>
		/// This holds the parsed numFmtId. It stays 0 when the attribute is missing, and
		/// int.TryParse also sets it to 0 when the text is not a number.
		/// </summary>
		internal int internalNumFmtId;
		internal int orgTblNo = -1;
		/// <summary>
		/// This key is filled at the end of GetElementData from internalNumFmtId and the formatCode
		/// text. The text is null when formatCode is absent.
		/// </summary>
		internal NumFmtKey numFmtKey = new NumFmtKey();

		public CT_numFmt()
		{
		}

		public CT_numFmt(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		// 組み込み表示形式の書式文字列（なければ null）
		internal static string GetBuiltinNumFmt(int numFmtId)
		{
			// The table holds ids 0 to 58. For example, 14 gives "yyyy/m/d", 23 to 26 give their
			// null entries, and 59 or any negative id returns null from the guard.
			if (numFmtId < 0 || numFmtId >= BuiltinNumFmt.Length)
			{ return null;}
			return BuiltinNumFmt[numFmtId];
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes == true)
			{
				int count = reader.AttributeCount;
				for (int loop = 0; loop < count; loop++)
				{
					reader.MoveToAttribute(loop);
					switch (reader.Name)
					{
						// c_AttributeMaker
						case "formatCode":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.formatCode, reader);
							break;

						// c_AttributeMaker
						case "numFmtId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.numFmtId, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement == false)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement)
					{ break;}

					if (reader.NodeType == XmlNodeType.Element)
					{ this.AppendDefaultNodeList(reader, null, -1, false);}
				}
			}

			// The conversion runs after the attribute loop, so the order of numFmtId and
			// formatCode in the file does not matter.
			if (XlsxBaseAttr.IsValid(numFmtId))
			{ int.TryParse(numFmtId.value, out this.internalNumFmtId);}

			numFmtKey.numFmtId = internalNumFmtId;
			// A missing formatCode leaves the key's code null rather than empty.
			numFmtKey.formatCode = (formatCode != null) ? formatCode.value : null;

			return true;
		}
	}
}

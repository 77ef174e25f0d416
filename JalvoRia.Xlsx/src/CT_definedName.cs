/*
 * Holds one defined name read from workbook XML: its name, localSheetId and comment attributes,
 * plus the reference text kept in nodeValue and parsed into formulaCtrl. GetElementData fills
 * these while reading. SetLocalSheetId and FlashString change them later and mark the node
 * modified so the change is kept.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// definedName（名前の定義：name、localSheetId、comment と参照範囲の文字列 nodeValue）
	/// </summary>
	internal class CT_definedName : XlsxBase
	{
		internal XlsxBaseAttr name;
		internal XlsxBaseAttr localSheetId;
		internal XlsxBaseAttr comment;

		internal int internalLocalSheetId = -1;				// シートの位置、-1 はブック全体
		internal FormulaCtrl formulaCtrl = new FormulaCtrl();	// nodeValue の解析結果
		internal int orgTblNo;								// mainNodeList での位置（検索テーブル用）

		public CT_definedName()
		{
		}

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int n = reader.AttributeCount;
				for (int i = 0; i < n; i++)
				{
					reader.MoveToAttribute(i);
					switch (reader.Name)
					{
						case "name":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref name, reader);
							break;
						case "localSheetId":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref localSheetId, reader);
							break;
						case "comment":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref comment, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}
			if (XlsxBaseAttr.IsValid(localSheetId))
			{
				// If the attribute text does not parse, TryParse stores 0 here, replacing the -1
				// default, so the name is then treated as belonging to sheet position 0.
				int.TryParse(localSheetId.value, out internalLocalSheetId);
			}

			if (reader.IsEmptyElement)
			{
				return true;
			}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{
					break;
				}
				if (reader.NodeType == XmlNodeType.Text
					|| reader.NodeType == XmlNodeType.Whitespace
					|| reader.NodeType == XmlNodeType.SignificantWhitespace)
				{
					// Each text or whitespace node replaces nodeValue, so the last one before the
					// end tag is the one kept.
					nodeValue = reader.Value;
				}
			}
			return true;
		}

		// シートの位置を変える（localSheetId 属性も）
		internal void SetLocalSheetId(int sheetNo)
		{
			internalLocalSheetId = sheetNo;
			// A book-wide name has no attribute object yet, so one is created and registered with
			// LearnAttribute before the value is set; for example, SetLocalSheetId(3) leaves the
			// attribute value "3".
			if (localSheetId == null)
			{
				localSheetId = new XlsxBaseAttr();
				LearnAttribute("localSheetId", null, localSheetId);
			}
			localSheetId.value = sheetNo.ToString();
			SetModify();
		}

		// 参照範囲の変更を nodeValue に書き戻して解析し直す
		internal void FlashString()
		{
			// The order matters: pending reference changes are first written into nodeValue, then
			// that new text is parsed again so formulaCtrl and nodeValue agree. The cast requires
			// this node's grandparent to be a CT_workbook.
			formulaCtrl.FlashString(ref nodeValue);
			formulaCtrl.AnalysString(nodeValue, null, ((CT_workbook)parent.parent).xlsxBookData);
			SetModify();
		}
	}
}

/*
 * Holds the list of column or row page breaks. Breaks are kept in ascending internalId order
 * through ChildCompare, which SetBreak's binary search and sorted insert depend on. SetElementData
 * only recomputes count and manualBreakCount from the current children. rowBreakMode decides only
 * the max attribute written on new breaks.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// colBreaks / rowBreaks（改ページの一覧。rowBreakMode が true なら rowBreaks）
	/// </summary>
	internal class CT_colBreaks : XlsxBase
	{
		internal XlsxBaseAttr count;
		internal XlsxBaseAttr manualBreakCount;

		/// <summary>
		/// Set by the owner; true means the breaks are row breaks, so a new break spans all
		/// columns.
		/// </summary>
		internal bool rowBreakMode;

		public CT_colBreaks()
		{
			// 改ページがなければ書き出さない
			baseExtendFlags |= BASEFLAG_NoExportByCountZero;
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
						case "count":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref count, reader);
							break;
						case "manualBreakCount":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref manualBreakCount, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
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
				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "brk":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_brk>(reader);
							break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		// 書き出しの前準備：件数を数え直す（書き出しは worksheet がまとめて行う）
		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{
			int n = GetMainChildCount();
			int manual = 0;
			for (int i = 0; i < n; i++)
			{
				CT_brk brk = (CT_brk)mainNodeList[i];
				if (XlsxBaseAttr.IsValid(brk.man) && (brk.man.value == "1" || brk.man.value == "true"))
				{
					manual++;
				}
			}

			if (count == null)
			{
				count = new XlsxBaseAttr();
				LearnAttribute("count", null, count);
			}
			count.value = n.ToString();

			if (manualBreakCount == null)
			{
				manualBreakCount = new XlsxBaseAttr();
				LearnAttribute("manualBreakCount", null, manualBreakCount);
			}
			manualBreakCount.value = manual.ToString();

			return true;
		}

		/// <summary>
		/// Subtraction is enough here, since ids are sheet row or column numbers and cannot
		/// overflow an int.
		/// </summary>
		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			return ((CT_brk)item1).internalId - ((CT_brk)item2).internalId;
		}

		// 改ページを置く（deleteThisData なら外す）。0 : 正常, 50 : 置けない
		internal int SetBreak(int pos, bool deleteThisData)
		{
			// 先頭の行（列）の前には改ページを置けない
			if (pos <= 0)
			{
				return 0;
			}

			CT_brk search = new CT_brk();
			search.internalId = pos;
			int index = BinarySearch(search, SearchMode.FindOnly, null);

			if (deleteThisData)
			{
				if (index >= 0)
				{
					RemoveChild(index);
					SetModify();
				}
				return 0;
			}

			if (index >= 0)
			{
				return 0;
			}

			if (GetMainChildCount() >= XlsxShared.XLSX_MAX_BREAK)
			{
				return 50; // XLSX_ERR_FILE_UPDATEBREAK
			}

			CT_brk brk = new CT_brk();
			brk.SetParent(this, "brk");
			brk.internalId = pos;
			brk.id = new XlsxBaseAttr();
			brk.id.value = pos.ToString();
			brk.LearnAttribute("id", null, brk.id);
			// 改ページの及ぶ範囲：行なら全列, 列なら全行
			brk.LearnAttribute("max", (rowBreakMode ? XlsxShared.XLSX_MAX_COLUMN : XlsxShared.XLSX_MAX_ROW).ToString());
			brk.man = new XlsxBaseAttr();
			brk.man.value = "1";
			brk.LearnAttribute("man", null, brk.man);

			// Inserted in sorted position so that later binary searches still find every break.
			SortedAddChild(brk, null);
			SetModify();
			return 0;
		}
	}
}

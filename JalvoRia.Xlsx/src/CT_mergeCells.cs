/*
 * Keeps a sheet's merged ranges as CT_mergeCell children and edits that list. SetMergeCell adds or
 * removes a range. ChangeAddress shifts or drops ranges after rows or columns are inserted or
 * deleted. SetElementData refreshes the count attribute from the number of children before output.
 * Every edit sets the ref text and then calls CT_mergeCell.SetRef, so the parsed corners match
 * what is written.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// mergeCells（結合したセル範囲の一覧）
	/// </summary>
	internal class CT_mergeCells : XlsxBase
	{
		internal XlsxBaseAttr count;

		public CT_mergeCells()
		{
			// 結合がなければ書き出さない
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
						case "mergeCell":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_mergeCell>(reader);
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
			// When the file had no count attribute, one is created and registered so the refreshed
			// number is written. For example, three mergeCell children give count="3".
			if (count == null)
			{
				count = new XlsxBaseAttr();
				LearnAttribute("count", null, count);
			}
			count.value = GetMainChildCount().ToString();
			return true;
		}

		// 範囲を結合する（deleteThisData なら結合を外す）
		// mergeCellAreaCheckMode : 重なる結合をすべて外す（false なら同じ範囲の結合だけ）
		internal bool SetMergeCell(int sx, int sy, int ex, int ey, bool deleteThisData, bool mergeCellAreaCheckMode)
		{
			// Excel2007AreaCheck takes the corners by ref and can adjust them. When it rejects the
			// area, nothing in the list changes.
			if (!XlsxShared.Excel2007AreaCheck(ref sx, ref sy, ref ex, ref ey))
			{
				return false;
			}

			// The loop walks from the end so that RemoveChild does not shift entries that are
			// still to be visited.
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_mergeCell cell = (CT_mergeCell)mainNodeList[i];
				bool hit;
				if (mergeCellAreaCheckMode)
				{
					// This is a rectangle overlap test. For example, an existing range (0,0)-(1,1)
					// and a new one (1,1)-(2,2) give 0<=2, 1>=1, 0<=2 and 1>=1, so the old range
					// is removed.
					hit = cell.rsx <= ex && cell.rex >= sx && cell.rsy <= ey && cell.rey >= sy;
				}
				else
				{
					hit = cell.rsx == sx && cell.rsy == sy && cell.rex == ex && cell.rey == ey;
				}
				if (hit)
				{
					RemoveChild(i);
				}
			}

			// 1 セルだけの結合は作らない
			if (!deleteThisData && (sx != ex || sy != ey))
			{
				// The new child's ref text is built from the corners and then parsed back by
				// SetRef, so its rsx to rey match the text that is written.
				CT_mergeCell cell = new CT_mergeCell();
				cell.SetParent(this, "mergeCell");
				cell.reference = new XlsxBaseAttr();
				cell.reference.value = XlsxShared.SetRefAddress(sx, sy, ex, ey);
				cell.LearnAttribute("ref", null, cell.reference);
				cell.SetRef();
				AddChild(cell);
			}

			// SetModify runs even when nothing was removed or added, for example a delete that
			// matched no range.
			SetModify();
			return true;
		}

		// 行・列の挿入／削除に合わせて範囲をずらす
		internal bool ChangeAddress(int baseX, int baseY, int deleteXCount, int deleteYCount, int moveXCount, int moveYCount)
		{
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_mergeCell cell = (CT_mergeCell)mainNodeList[i];
				// Ranges whose ref could not be parsed are left as they are.
				if (cell.rsx < 0)
				{
					continue;
				}
				int sx = cell.rsx;
				int sy = cell.rsy;
				int ex = cell.rex;
				int ey = cell.rey;
				// The call updates the four corners in place. A result of 0 is taken as no change:
				// the range and the modify flag are left alone.
				int result = FormulaCtrl.ChangeAddressXYW(baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount,
					ref sx, ref sy, 3, ref ex, ref ey, 3, false);
				if (result == 0)
				{
					continue;
				}
				if (result == 2 || (sx == ex && sy == ey))
				{
					// 範囲が消えた（1 セルになった）結合は外す
					RemoveChild(i);
				}
				else
				{
					cell.reference.value = XlsxShared.SetRefAddress(sx, sy, ex, ey);
					cell.SetRef();
				}
				SetModify();
			}
			return true;
		}
	}
}

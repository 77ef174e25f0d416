/*
 * Holds one worksheet row. Its cells are CT_c children ordered by column rx through ChildCompare,
 * which lets SelectCell and RemoveCell find a column with BinarySearch. Reading turns the 1-based
 * r attribute into the 0-based ry, falling back on the previous row held in the parent
 * CT_sheetData. Cell edits and column shifts keep each cell's r text in step with rx and ry
 * through SetCellAddress and set the modify flag. SetElementData rebuilds spans for modified rows
 * before the default output.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// row（1 行分。セル CT_c を列の順に mainNodeList に持つ）
	/// </summary>
	internal class CT_row : XlsxBase
	{
		internal XlsxBaseAttr r;
		internal XlsxBaseAttr spans;
		internal XlsxBaseAttr s;
		internal XlsxBaseAttr ht;
		internal XlsxBaseAttr hidden;
		internal XlsxBaseAttr customHeight;

		// 0 始まりの行番号
		internal int ry;
		// r のないセルの列番号を数える（CT_c が使う）
		internal int defrx = -1;
		// 一時ファイルに書いたセルの位置（CT_c.Save が使う）
		internal CellIndexInfo currentCellInfo = new CellIndexInfo();

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int count = reader.AttributeCount;
				for (int i = 0; i < count; i++)
				{
					reader.MoveToAttribute(i);
					switch (reader.Name)
					{
						case "r":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r, reader);
							break;
						case "spans":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref spans, reader);
							break;
						case "s":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref s, reader);
							break;
						case "ht":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref ht, reader);
							break;
						case "hidden":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref hidden, reader);
							break;
						case "customHeight":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref customHeight, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}

			// 行番号（r がなければ前の行の次）
			CT_sheetData sheetData = (CT_sheetData)parent;
			// For example, r="5" gives ry 4. Without a usable r, the row follows the previous one,
			// so after ry 4 it becomes 5. The parent must be the CT_sheetData, because its defry
			// is read here and then updated for the next row.
			if (XlsxBaseAttr.IsValid(r) && int.TryParse(r.value, out ry))
			{
				ry--;
			}
			else
			{
				ry = sheetData.defry + 1;
			}
			sheetData.defry = ry;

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
						case "c":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_c>(reader);
							break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{
			// 変更した行は spans（セルのある列の範囲）を付け直す
			if (modify && spans != null)
			{
				// For example, cells at rx 0 and 4 give spans "1:5", and a row with no cells gets
				// an empty spans. Rows that are unmodified or have no spans keep the text as read.
				int n = GetMainChildCount();
				spans.value = n == 0 ? "" :
					(((CT_c)mainNodeList[0]).rx + 1).ToString() + ":" + (((CT_c)mainNodeList[n - 1]).rx + 1).ToString();
			}
			return SetDefaultElementData(xml, namespaceURI);
		}

		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			// The sign follows the column difference, which gives the left-to-right order the
			// cells are kept in.
			return ((CT_c)item1).rx - ((CT_c)item2).rx;
		}

		// 行をセルごと写す
		internal void Copy(CT_row row)
		{
			base.Copy(row);
			// After base.Copy, the typed fields are pointed by name at the copied attribute
			// objects, so later edits to a field change the attribute that is written.
			foreach (XlsxBaseAttr a in attributeList)
			{
				switch (a.name)
				{
					case "r": r = a; break;
					case "spans": spans = a; break;
					case "s": s = a; break;
					case "ht": ht = a; break;
					case "hidden": hidden = a; break;
					case "customHeight": customHeight = a; break;
				}
			}
			ry = row.ry;
			defrx = row.defrx;

			// Each source cell is copied into a new CT_c parented to this row, and its r attribute
			// is registered again.
			foreach (CT_c src in row.mainNodeList)
			{
				CT_c cell = new CT_c();
				cell.Copy(src);
				cell.SetParent(this);
				cell.LearnAttribute("r", null, cell.r, true);
				mainNodeList.Add(cell);
			}
		}

		// 列 sx のセル（create なら無いときに作る）
		internal CT_c SelectCell(int sx, bool create)
		{
			// This probe cell carries only the column, which is all that ChildCompare looks at.
			CT_c search = new CT_c();
			search.rx = sx;
			int index = BinarySearch(search, SearchMode.FindOnly, null);
			if (index >= 0)
			{
				return (CT_c)mainNodeList[index];
			}
			if (!create)
			{
				return null;
			}
			// CreateCell calls SelectCell again with create false, so the two methods do not loop.
			return CreateCell(sx, null, false);
		}

		// 列 sx にセルを作る（sourceCell があれば写す）。replace なら今のセルと取り替える
		internal CT_c CreateCell(int sx, CT_c sourceCell, bool replace)
		{
			CT_c cell = SelectCell(sx, false);
			if (cell != null)
			{
				if (!replace)
				{
					return cell;
				}
				// When replace is set, the old cell is removed first so the column never holds two
				// cells.
				RemoveCell(sx);
			}

			cell = new CT_c();
			if (sourceCell != null)
			{
				cell.Copy(sourceCell);
			}
			else
			{
				cell.internals = -1;
			}
			cell.SetParent(this, "c");
			cell.rx = sx;
			cell.ry = ry;
			// The cell takes the row's ry, and its r text is set before SortedAddChild places it
			// by column.
			SetCellAddress(cell);

			SortedAddChild(cell, null);
			SetModify();
			return cell;
		}

		internal bool RemoveCell(int sx)
		{
			CT_c search = new CT_c();
			search.rx = sx;
			int index = BinarySearch(search, SearchMode.FindOnly, null);
			if (index < 0)
			{
				return false;
			}
			SetModify();
			return RemoveChild(index);
		}

		internal bool WriteValue(int sx, XlsxCellValue cellValue)
		{
			// SelectCell with create set makes the cell when it is missing, so the value always
			// has a cell to go into.
			return SelectCell(sx, true).WriteValue(cellValue);
		}

		// 列 rx の前に count 列入れる（はみ出したセルは消す）
		internal bool ColumnInsert(int rx, int count)
		{
			// The loop walks from the last column down and stops at the first cell left of rx,
			// relying on column order. For example, inserting 2 columns at rx 3 moves cells at 3
			// and 5 to 5 and 7 and leaves a cell at 1 alone.
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_c cell = (CT_c)mainNodeList[i];
				if (cell.rx < rx)
				{
					break;
				}
				// A cell that the shift would push past XLSX_MAX_COLUMN is removed instead of
				// moved.
				if (cell.rx + count > XlsxShared.XLSX_MAX_COLUMN)
				{
					RemoveChild(i);
				}
				else
				{
					cell.rx += count;
					SetCellAddress(cell);
				}
				SetModify();
			}
			return true;
		}

		// 列 rx から count 列のセルを消す（condense なら後ろのセルを詰める）
		internal bool ColumnDelete(int rx, int count, bool condense)
		{
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_c cell = (CT_c)mainNodeList[i];
				if (cell.rx < rx)
				{
					break;
				}
				// For example, with rx 2 and count 3, cells at 2, 3 and 4 are removed. With
				// condense, a cell at 6 moves to 3; without it, the cell stays and the modify flag
				// is not set for it.
				if (cell.rx < rx + count)
				{
					RemoveChild(i);
				}
				else if (condense)
				{
					cell.rx -= count;
					SetCellAddress(cell);
				}
				else
				{
					continue;
				}
				SetModify();
			}
			return true;
		}

		// セルの r を rx, ry に合わせる
		private void SetCellAddress(CT_c cell)
		{
			if (cell.r == null)
			{
				cell.r = new XlsxBaseAttr();
			}
			// The r text is rebuilt from rx and ry and then registered again, so the written
			// address follows any shift.
			cell.r.value = new XlsxShared.Cells(cell.rx, cell.ry).GetName();
			cell.LearnAttribute("r", null, cell.r, true);
		}
	}
}

/*
 * Keeps the workbook's defined names in mainNodeList, plus a second list, searchTable, that holds
 * the same names ordered for BinarySearch by ChildCompare (name ignoring case, then sheet
 * position). SearchDefinedNameNo rebuilds searchTable whenever its size differs from the name
 * count, then finds a name or appends a new one. Sheet inserts, deletes and renames, and row or
 * column moves, are pushed into each name's localSheetId or formulaCtrl. InsertSheet and
 * DeleteSheet empty searchTable so that the next search rebuilds it with fresh positions and
 * order.
 */
using System.Collections.Generic;
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// definedNames（workbook.xml の名前の定義の一覧）
	/// </summary>
	internal class CT_definedNames : XlsxBase
	{
		internal List<XlsxBase> searchTable = new List<XlsxBase>();	// 名前・シートの順の検索テーブル

		public CT_definedNames()
		{
			// 名前がなければ書き出さない
			baseExtendFlags |= BASEFLAG_NoExportByCountZero;
		}

		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
					searchTable.Clear();
					searchTable = null;
				}
			}
			base.Dispose(disposing);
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
					LearnAttribute(reader.Name, reader.Value);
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
						case "definedName":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_definedName>(reader);
							break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		// 書き出しの前準備：参照範囲の変更を nodeValue に書き戻す（書き出しは workbook が行う）
		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{
			// Neither xml nor namespaceURI is used here; only names whose formulaCtrl reports
			// isModify have their text rebuilt.
			foreach (CT_definedName definedName in mainNodeList)
			{
				if (definedName.formulaCtrl.isModify)
				{
					definedName.FlashString();
				}
			}
			return true;
		}

		// 名前とシートで探し、mainNodeList の位置を返す（createMode なら、なければ作る）。key が null なら検索テーブルの作成だけ
		internal int SearchDefinedNameNo(DefinedNameKey key)
		{
			int count = GetMainChildCount();
			// A count mismatch is the only trigger for a rebuild. During the rebuild each name's
			// orgTblNo is reset to its index, so a hit in the sorted table maps back to
			// mainNodeList.
			if (count != searchTable.Count)
			{
				searchTable.Clear();
				for (int i = 0; i < count; i++)
				{
					CT_definedName definedName = (CT_definedName)mainNodeList[i];
					definedName.orgTblNo = i;
					SortedAddChild(definedName, searchTable);
				}
			}
			if (key == null)
			{
				return -1;
			}

			// This probe node carries only the fields ChildCompare reads and is never added to the
			// tree.
			CT_definedName search = new CT_definedName();
			search.name = new XlsxBaseAttr();
			search.name.value = key.name;
			search.internalLocalSheetId = key.localSheetId;
			int loc = BinarySearch(search, SearchMode.FindOnly, searchTable);
			if (loc >= 0)
			{
				return ((CT_definedName)searchTable[loc]).orgTblNo;
			}
			if (!key.createMode)
			{
				return -1;
			}

			CT_definedName child = new CT_definedName();
			child.SetParent(this, "definedName");
			child.name = new XlsxBaseAttr();
			child.name.value = key.name;
			child.LearnAttribute("name", null, child.name);
			if (!string.IsNullOrEmpty(key.comment))
			{
				child.comment = new XlsxBaseAttr();
				child.comment.value = key.comment;
				child.LearnAttribute("comment", null, child.comment);
			}
			if (key.localSheetId >= 0)
			{
				child.SetLocalSheetId(key.localSheetId);
			}
			child.nodeValue = key.areas;
			// This uses parent directly because the parent of this list is the workbook, one level
			// above the grandparent lookup in CT_definedName.FlashString.
			child.formulaCtrl.AnalysString(key.areas, null, ((CT_workbook)parent).xlsxBookData);
			// The new name is appended, so its index equals the old count; for example, with 4
			// names the new one becomes number 4.
			child.orgTblNo = count;
			AddChild(child);
			SortedAddChild(child, searchTable);
			SetModify();
			return count;
		}

		// 行・列の挿入／削除を sheetId のシートを指す参照に反映する
		internal bool ChangeAddress(int baseX, int baseY, int deleteXCount, int deleteYCount, int moveXCount, int moveYCount, int sheetId)
		{
			foreach (CT_definedName definedName in mainNodeList)
			{
				if (definedName.formulaCtrl.ChangeCtrlAddress(sheetId, baseX, baseY, deleteXCount, deleteYCount,
					moveXCount, moveYCount, true, false))
				{
					definedName.FlashString();
				}
			}
			return true;
		}

		// insertPosition の位置にシートが count 枚挿入された：シート固有の名前の位置をずらす
		internal bool InsertSheet(int insertPosition, int count)
		{
			foreach (CT_definedName definedName in mainNodeList)
			{
				// Book-wide names (-1) fall below any insert position of 0 or more and stay
				// unchanged. For example, insertPosition 1 with count 2 moves a name on sheet 1 to
				// sheet 3 and leaves sheet 0 alone.
				if (definedName.internalLocalSheetId >= insertPosition)
				{
					definedName.SetLocalSheetId(definedName.internalLocalSheetId + count);
				}
			}
			searchTable.Clear();
			return true;
		}

		// sheetNo の位置のシートが削除される：そのシート固有の名前を削除し、後ろのシートの名前の位置を詰める
		internal bool DeleteSheet(int sheetNo)
		{
			// The loop walks backward so that RemoveChild(i) only shifts entries already visited.
			// For example, deleting sheet 2 removes the names on sheet 2, moves those on sheet 3
			// to sheet 2, and keeps -1, 0 and 1 as they are.
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_definedName definedName = (CT_definedName)mainNodeList[i];
				if (definedName.internalLocalSheetId == sheetNo)
				{
					RemoveChild(i);
					SetModify();
				}
				else if (definedName.internalLocalSheetId > sheetNo)
				{
					definedName.SetLocalSheetId(definedName.internalLocalSheetId - 1);
				}
			}
			searchTable.Clear();
			return true;
		}

		// シート名の変更：sheetId（>= 0）のシート名を書き直す印を付け、変更後の -1 で書き戻す
		internal void SetRenameFlag(int sheetId)
		{
			foreach (CT_definedName definedName in mainNodeList)
			{
				if (sheetId >= 0)
				{
					definedName.formulaCtrl.ChangeSheetName(sheetId);
				}
				else if (definedName.formulaCtrl.isModify)
				{
					definedName.FlashString();
				}
			}
		}

		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			CT_definedName a1 = (CT_definedName)item1;
			CT_definedName a2 = (CT_definedName)item2;
			int cmp = string.Compare(a1.name != null ? a1.name.value : null, a2.name != null ? a2.name.value : null, true);
			if (cmp != 0)
			{
				return cmp;
			}
			// For example, "Print_Area" on sheet 0 and "print_area" on sheet 1 tie on name, then 0
			// - 1 = -1 puts sheet 0 first. A book-wide -1 sorts before every sheet.
			return a1.internalLocalSheetId - a2.internalLocalSheetId;
		}
	}
}

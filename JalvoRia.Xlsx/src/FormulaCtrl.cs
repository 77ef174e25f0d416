/*
 * Splits a formula or reference string into an ordered list of items, each either plain text or a
 * parsed reference with its sheetId, coordinates and $ flags. AnalysString must run first; until
 * then the other instance methods return false. The edit methods change reference items in place
 * and set their modify flags and isModify. FlashString then rebuilds the string, writing untouched
 * items verbatim and modified ones from their coordinates. ChangeAddressRef, ChangeAddressXYW and
 * ChangeAxis are static and also work on bare references without a parsed formula.
 */
using System.Collections.Generic;
using System.Text;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 数式・参照文字列（セルの数式、名前の定義、グラフの参照）を参照と文字列に分け、
	/// 行・列の挿入／削除、シートのコピー・名前の変更に合わせて参照を付け替え、文字列に戻す。
	/// 参照先のシートは sheetId（CT_worksheet.ownSheetIndex）で持つ。
	/// </summary>
	internal class FormulaCtrl
	{
		// 数式の一片（参照か、そのままの文字列）
		private class Item
		{
			/// <summary>
			/// For a reference this is the whole source substring, including any sheet prefix, so
			/// joining every item's text in order gives back the parsed formula exactly.
			/// </summary>
			internal string text;				// 元の文字列
			internal bool isRef;
			internal string prefix = "";		// シート名の部分（"Sheet1!"、"'Sheet 1'!"、なければ ""）
			internal int sheetId = -1;			// 参照先の sheetId（不明は -1）
			internal int sx, sy, ex, ey;		// -1 は行全体・列全体
			internal int sflg, eflg;			// 相対フラグ（2:列が相対、1:行が相対）
			internal bool isArea;				// 範囲（A1:B2）
			internal bool modify;				// 書き直す
			internal bool sheetModify;			// シート名を書き直す
			internal bool deleted;				// 参照先が削除された（#REF!）
		}

		internal bool isModify;					// FlashString で書き戻す変更がある
		/// <summary>
		/// Kept in formula order; text and reference items alternate as they appear in the string.
		/// </summary>
		private List<Item> items;
		private XlsxBookData bookData;

		/*------------------------------------------------------------*/
		// 数式を解析する。シート名のない参照は sheetData のシートを指す。
		internal bool AnalysString(string formula, XlsxSheetData sheetData, XlsxBookData bookData)
		{
			items = new List<Item>();
			isModify = false;
			// The book is needed to turn sheet prefixes into sheetIds and back; without one,
			// prefixed references get sheetId -1.
			this.bookData = bookData != null ? bookData : (sheetData != null ? sheetData.xlsxBookData : null);
			// References written without a sheet prefix are given this id.
			int ownSheetId = (sheetData != null && sheetData.worksheet != null) ? sheetData.worksheet.ownSheetIndex : -1;
			// A null formula leaves an empty, non-null list, so later calls succeed and
			// FlashString yields "".
			if (formula == null)
			{
				return true;
			}

			StringBuilder literal = new StringBuilder();
			int len = formula.Length;
			int i = 0;
			while (i < len)
			{
				char c = formula[i];
				int end;
				// A string constant is copied whole, so text such as "A1" inside quotes is never
				// taken as a reference; doubled quotes stay inside the constant.
				if (c == '"')
				{
					// 文字列定数
					end = SkipQuoted(formula, i);
					literal.Append(formula, i, end - i);
					i = end;
					continue;
				}
				// Error values are consumed with their trailing '!' or '?' (#REF!, #DIV/0!,
				// #NAME?), so that '!' is not read as a sheet separator.
				if (c == '#')
				{
					// エラー値（#REF! など）
					end = i + 1;
					while (end < len && (char.IsLetterOrDigit(formula[end]) || formula[end] == '/'))
					{
						end++;
					}
					if (end < len && (formula[end] == '!' || formula[end] == '?'))
					{
						end++;
					}
					literal.Append(formula, i, end - i);
					i = end;
					continue;
				}
				// Operators, commas, parentheses and spaces go into the pending literal one
				// character at a time.
				if (c != '\'' && c != '[' && !IsWordChar(c))
				{
					literal.Append(c);
					i++;
					continue;
				}

				// 語（名前、参照、関数名）か 'シート名'
				end = c == '\'' ? SkipQuoted(formula, i) : WordEnd(formula, i);
				int refStart = i;
				string prefix = "";
				// A word followed by '!' is a sheet prefix. Example: in 'My Sheet'!B3 the prefix
				// is "'My Sheet'!" and parsing of the reference starts at B.
				if (end < len && formula[end] == '!')
				{
					prefix = formula.Substring(i, end + 1 - i);
					refStart = end + 1;
				}
				else if (c == '\'')
				{
					literal.Append(formula, i, end - i);
					i = end;
					continue;
				}

				int refEnd;
				Item item = ParseRef(formula, refStart, out refEnd);
				// A parse is rejected when more of a word, '(', '!' or '[' follows. Example: in
				// LOG10( the text "LOG10" parses as a column and row, but the '(' after it rejects
				// it; in 1.5 the '.' rejects "1".
				if (item == null ||
					(refEnd < len && (IsWordChar(formula[refEnd]) || formula[refEnd] == '(' || formula[refEnd] == '!' || formula[refEnd] == '[')))
				{
					// 参照ではない（シート名の部分だけ文字列にして続きを見る）
					end = prefix.Length > 0 ? refStart : end;
					literal.Append(formula, i, end - i);
					i = end;
					continue;
				}

				// Pending text is flushed before the reference is added, which keeps the items in
				// source order.
				if (literal.Length > 0)
				{
					items.Add(NewText(literal.ToString()));
					literal.Length = 0;
				}
				item.text = formula.Substring(i, refEnd - i);
				item.prefix = prefix;
				// An unknown sheet name, or a missing book, gives -1.
				item.sheetId = prefix.Length > 0 ? GetSheetId(prefix) : ownSheetId;
				items.Add(item);
				i = refEnd;
			}
			if (literal.Length > 0)
			{
				items.Add(NewText(literal.ToString()));
			}
			return true;
		}

		/*------------------------------------------------------------*/
		// 変更を反映した数式を返す
		internal bool FlashString(ref string formula)
		{
			if (items == null)
			{
				return false;
			}

			StringBuilder sb = new StringBuilder();
			foreach (Item it in items)
			{
				// Unmodified items keep their exact source spelling, including case and any
				// prefix.
				if (!it.isRef || !it.modify)
				{
					sb.Append(it.text);
					continue;
				}
				// A regenerated prefix uses the sheet's name at this moment; if the sheet cannot
				// be found, the original prefix is kept.
				string prefix = it.sheetModify ? GetSheetPrefix(it.sheetId) : null;
				sb.Append(prefix != null ? prefix : it.prefix);
				// A deleted reference keeps its prefix, giving for example Sheet2!#REF!.
				sb.Append(it.deleted ? "#REF!" : AddressString(it.sx, it.sy, it.sflg, it.ex, it.ey, it.eflg, it.isArea));
			}
			formula = sb.ToString();
			return true;
		}

		/*------------------------------------------------------------*/
		// 行・列の挿入／削除、移動（ChangeAddressXYW）を targetSheetId のシートを指す参照に行う
		// （isChangeRefSheet なら他のシートを指す参照にも行う）
		internal bool ChangeCtrlAddress(int targetSheetId, int baseX, int baseY, int deleteXCount, int deleteYCount,
			int moveXCount, int moveYCount, bool absoluteChange, bool isChangeRefSheet)
		{
			if (items == null)
			{
				return false;
			}

			bool changed = false;
			foreach (Item it in items)
			{
				// Text items and references already turned into #REF! are skipped, as are
				// references to other sheets unless isChangeRefSheet is set.
				if (!it.isRef || it.deleted || (it.sheetId != targetSheetId && !isChangeRefSheet))
				{
					continue;
				}
				// The coordinates are changed in place through ref parameters.
				int result = ChangeAddressXYW(baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount,
					ref it.sx, ref it.sy, it.sflg, ref it.ex, ref it.ey, it.eflg, absoluteChange);
				if (result == 0)
				{
					continue;
				}
				// Once marked deleted, the reference is printed as #REF! whatever its coordinates
				// now hold.
				if (result == 2)
				{
					it.deleted = true;
				}
				it.modify = true;
				changed = true;
			}
			if (changed)
			{
				isModify = true;
			}
			return changed;
		}

		/*------------------------------------------------------------*/
		// targetSheetId のシート名が変わる：そのシート名を書き直す（FlashString 時の名前で）
		internal bool ChangeSheetName(int targetSheetId)
		{
			if (items == null)
			{
				return false;
			}

			bool changed = false;
			foreach (Item it in items)
			{
				// Only prefixed references are marked; unprefixed ones have no name in the text to
				// rewrite. The new name is read from the book when FlashString runs, so the rename
				// must be applied to the book before that call.
				if (it.isRef && it.prefix.Length > 0 && it.sheetId == targetSheetId)
				{
					it.sheetModify = it.modify = true;
					changed = true;
				}
			}
			if (changed)
			{
				isModify = true;
			}
			return changed;
		}

		/*------------------------------------------------------------*/
		// sourceSheetId のシートを指す参照を destinationSheetId のシートへ付け替える（シートのコピー）
		internal bool ChangeSheetId(int sourceSheetId, int destinationSheetId)
		{
			if (items == null)
			{
				return false;
			}

			bool changed = false;
			foreach (Item it in items)
			{
				if (!it.isRef || it.sheetId != sourceSheetId)
				{
					continue;
				}
				// Every matching reference is retargeted, unprefixed ones included, but only
				// prefixed ones count as a change, since the text of an unprefixed one does not
				// change. A call that retargets only unprefixed references therefore returns
				// false, yet later calls see the new id.
				it.sheetId = destinationSheetId;
				if (it.prefix.Length > 0)
				{
					it.sheetModify = it.modify = true;
					changed = true;
				}
			}
			if (changed)
			{
				isModify = true;
			}
			return changed;
		}

		/*------------------------------------------------------------*/
		// 最初の参照（sheetId、始点、終点）
		internal bool GetFirstAddress(ref int sheetId, ref int sx, ref int sy, ref int ex, ref int ey)
		{
			int areaCount = 0;
			return GetAreaAddress(0, ref areaCount, ref sheetId, ref sx, ref sy, ref ex, ref ey);
		}

		/*------------------------------------------------------------*/
		// index 番目の参照（areaCount は参照の数）。index が範囲外なら false
		internal bool GetAreaAddress(int index, ref int areaCount, ref int sheetId, ref int sx, ref int sy, ref int ex, ref int ey)
		{
			areaCount = 0;
			Item found = null;
			if (items != null)
			{
				// The loop runs over all items, so areaCount ends up as the total number of
				// references even after the wanted one is found, and also when false is returned.
				foreach (Item it in items)
				{
					if (!it.isRef)
					{
						continue;
					}
					if (areaCount == index)
					{
						found = it;
					}
					areaCount++;
				}
			}
			if (found == null)
			{
				return false;
			}
			// References already marked deleted are still returned with their last coordinates.
			sheetId = found.sheetId;
			sx = found.sx;
			sy = found.sy;
			ex = found.ex;
			ey = found.ey;
			return true;
		}

		/*------------------------------------------------------------*/
		// index 番目の参照を変える（index が -1 なら ',' で区切って絶対参照を加える）
		internal bool SetAreaAddress(int index, int sheetId, int sx, int sy, int ex, int ey)
		{
			Item it;
			// A new reference has both flags at 0, so it prints with $ on the column and the row;
			// its prefix is empty when the sheet is not found.
			if (index < 0)
			{
				it = new Item();
				it.isRef = true;
				string prefix = GetSheetPrefix(sheetId);
				it.prefix = prefix != null ? prefix : "";
				// A separating comma is added only when the list already holds a reference.
				if (FindRef(0) >= 0)
				{
					items.Add(NewText(","));
				}
				items.Add(it);
			}
			else
			{
				int pos = FindRef(index);
				if (pos < 0)
				{
					return false;
				}
				it = items[pos];
				// The prefix is replaced only when the sheet changes; an item that had no prefix
				// gains one when it is moved to another sheet.
				if (it.sheetId != sheetId)
				{
					string prefix = GetSheetPrefix(sheetId);
					it.prefix = prefix != null ? prefix : it.prefix;
				}
			}
			it.sheetId = sheetId;
			it.sx = sx;
			it.sy = sy;
			it.ex = ex;
			it.ey = ey;
			// Equal start and end points give a single-cell address; a -1 component (whole row or
			// column) always needs the range form.
			it.isArea = sx != ex || sy != ey || sx < 0 || sy < 0;
			it.deleted = false;
			it.modify = true;
			isModify = true;
			return true;
		}

		/*------------------------------------------------------------*/
		// index 番目の参照を区切りの ',' とともに取り除く
		internal bool DelAreaAddress(int index)
		{
			int pos = FindRef(index);
			if (pos < 0)
			{
				return false;
			}
			items.RemoveAt(pos);
			// Exactly one neighbouring comma is removed, taken first from the start of the text
			// that follows and otherwise from the end of the text before. Example: for A1,B2,C3,
			// deleting index 1 leaves A1,C3; deleting index 2 trims the preceding comma and leaves
			// A1,B2.
			if (pos < items.Count && !items[pos].isRef && items[pos].text.StartsWith(","))
			{
				items[pos].text = items[pos].text.Substring(1);
			}
			else if (pos > 0 && !items[pos - 1].isRef && items[pos - 1].text.EndsWith(","))
			{
				items[pos - 1].text = items[pos - 1].text.Substring(0, items[pos - 1].text.Length - 1);
			}
			isModify = true;
			return true;
		}

		/*------------------------------------------------------------*/
		// 参照文字列（A1、A1:B2）に ChangeAddressXYW を行い、変わったら書き換える。戻り値は ChangeAddressXYW と同じ
		internal static int ChangeAddressRef(int baseX, int baseY, int deleteXCount, int deleteYCount,
			int moveXCount, int moveYCount, ref string reference)
		{
			// The flags start as 3 (column and row relative) in case the parser leaves them unset.
			int sx = -1, sy = -1, ex = -1, ey = -1, sflg = 3, eflg = 3;
			if (!XlsxShared.A1toXYW(reference, ref sx, ref sy, ref ex, ref ey, ref sflg, ref eflg))
			{
				return 0;
			}
			bool isArea = reference.IndexOf(':') >= 0;
			// For a single cell the end flags copy the start flags, so both ends move alike.
			if (!isArea)
			{
				eflg = sflg;
			}
			int result = ChangeAddressXYW(baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount,
				ref sx, ref sy, sflg, ref ex, ref ey, eflg, true);
			// The string is rewritten only when the result is 1; when it is 2 (all of it deleted),
			// the reference is left as it was and the caller must handle it.
			if (result == 1)
			{
				reference = AddressString(sx, sy, sflg, ex, ey, eflg, isArea);
			}
			return result;
		}

		/*------------------------------------------------------------*/
		// 範囲 (sx,sy)-(ex,ey) をずらす。
		//   base から delete 個の列・行を削除して詰める（負の move も削除として扱う）、base から move 個を挿入してずらす。
		//   動かすのは相対参照の成分（flg の 2:列、1:行）だけ、absoluteChange なら絶対参照も。-1 の成分（行全体・列全体）は動かさない。
		// 戻り値：0 変化なし、1 変わった、2 範囲がすべて削除された
		internal static int ChangeAddressXYW(int baseX, int baseY, int deleteXCount, int deleteYCount,
			int moveXCount, int moveYCount, ref int sx, ref int sy, int sflg, ref int ex, ref int ey, int eflg,
			bool absoluteChange)
		{
			// Columns use flag bit 2 and rows flag bit 1; absoluteChange moves components that
			// have a $ as well.
			int resultX = ChangeAxis(baseX, deleteXCount, moveXCount, ref sx, absoluteChange || (sflg & 2) != 0,
				ref ex, absoluteChange || (eflg & 2) != 0, XlsxShared.XLSX_MAX_COLUMN);
			if (resultX == 2)
			{
				return 2;
			}
			int resultY = ChangeAxis(baseY, deleteYCount, moveYCount, ref sy, absoluteChange || (sflg & 1) != 0,
				ref ey, absoluteChange || (eflg & 1) != 0, XlsxShared.XLSX_MAX_ROW);
			if (resultY == 2)
			{
				return 2;
			}
			// Each axis yields 0 or 1 at this point, so OR-ing them gives 1 when either axis
			// changed.
			return resultX | resultY;
		}

		/*------------------------------------------------------------*/
		private static int ChangeAxis(int basePos, int deleteCount, int moveCount, ref int s, bool sChange, ref int e, bool eChange, int max)
		{
			// A whole-row or whole-column component (-1) on this axis is never moved.
			if (s < 0 || e < 0)
			{
				return 0;
			}
			// A negative move is a deletion. Example: move -2 becomes delete 2 with no insertion.
			if (moveCount < 0)
			{
				deleteCount -= moveCount;
				moveCount = 0;
			}
			int orgS = s;
			int orgE = e;
			if (deleteCount > 0)
			{
				// Example: base 3, delete 2 gives last 4. Range 2..6 becomes 2..4; range 4..7
				// becomes 3..5; range 1..3 becomes 1..2; range 3..4 is removed.
				int last = basePos + deleteCount - 1;
				// The range is removed only when both ends may move; if one end is absolute and
				// absoluteChange is false, it is clamped instead.
				if (sChange && eChange && s >= basePos && e <= last)
				{
					return 2;
				}
				if (sChange)
				{
					if (s > last)
					{
						s -= deleteCount;
					}
					else if (s >= basePos)
					{
						s = basePos;
					}
				}
				if (eChange)
				{
					if (e > last)
					{
						e -= deleteCount;
					}
					else if (e >= basePos)
					{
						e = basePos - 1;
					}
				}
			}
			// Inserting shifts only positions at or after base. Example: base 3, move 2 turns 3..5
			// into 5..7 and stretches 1..3 to 1..5.
			if (moveCount > 0)
			{
				if (sChange && s >= basePos)
				{
					s += moveCount;
				}
				if (eChange && e >= basePos)
				{
					e += moveCount;
				}
				// A start pushed past the sheet limit removes the range; an end past it is clamped
				// to the limit.
				if (s > max)
				{
					return 2;
				}
				if (e > max)
				{
					e = max;
				}
			}
			return (s != orgS || e != orgE) ? 1 : 0;
		}

		/*------------------------------------------------------------*/
		// [$]列[$]行、[$]列（列全体）、[$]行（行全体）と、その範囲を読む
		private static Item ParseRef(string s, int p, out int end)
		{
			end = p;
			int q = PointEnd(s, p);
			if (q == p)
			{
				return null;
			}
			Item it = new Item();
			it.isRef = true;
			// Whatever XlsxShared.A1toXY rejects is not a reference.
			if (!XlsxShared.A1toXY(s.Substring(p, q - p), ref it.sx, ref it.sy, ref it.sflg))
			{
				return null;
			}
			it.ex = it.sx;
			it.ey = it.sy;
			it.eflg = it.sflg;
			if (q < s.Length && s[q] == ':')
			{
				int r = PointEnd(s, q + 1);
				int x = -1, y = -1, flg = 3;
				// The second point must have the same kind of parts as the first. In "A:C" both
				// lack rows and form a column range; in "A1:C" the kinds differ, so only A1 is
				// taken and ":C" stays text.
				if (r > q + 1 && XlsxShared.A1toXY(s.Substring(q + 1, r - q - 1), ref x, ref y, ref flg)
					&& (x < 0) == (it.sx < 0) && (y < 0) == (it.sy < 0))
				{
					it.ex = x;
					it.ey = y;
					it.eflg = flg;
					it.isArea = true;
					q = r;
				}
			}
			// A lone column or row is accepted only as part of a range; otherwise words such as
			// SUM would be read as columns.
			if (!it.isArea && (it.sx < 0 || it.sy < 0))
			{
				return null;
			}
			end = q;
			return it;
		}

		/*------------------------------------------------------------*/
		private static int PointEnd(string s, int p)
		{
			int len = s.Length;
			int j = p;
			// Reads [$]letters[$]digits and returns the index after it. Example: "AB12" takes 4
			// characters; with more than three letters ("ABCD1") nothing is taken and p is
			// returned.
			if (j < len && s[j] == '$')
			{
				j++;
			}
			int k = j;
			while (k < len && ((s[k] >= 'A' && s[k] <= 'Z') || (s[k] >= 'a' && s[k] <= 'z')))
			{
				k++;
			}
			if (k - j > 3)
			{
				return p;
			}
			int m = k;
			// A $ before the digits is taken only after letters; with no letters the digits start
			// right after the first $.
			if (k > j && m < len && s[m] == '$')
			{
				m++;
			}
			int d = m;
			while (d < len && s[d] >= '0' && s[d] <= '9')
			{
				d++;
			}
			if (d > m)
			{
				return d;
			}
			// Letters without digits end the point at the letters (a column only); no letters and
			// no digits return p.
			return k > j ? k : p;
		}

		/*------------------------------------------------------------*/
		private static string AddressString(int sx, int sy, int sflg, int ex, int ey, int eflg, bool isArea)
		{
			string address = new XlsxShared.Cells().SetXY(sx, sy, sflg);
			if (!isArea)
			{
				return address;
			}
			return address + ":" + new XlsxShared.Cells().SetXY(ex, ey, eflg);
		}

		/*------------------------------------------------------------*/
		private static bool IsWordChar(char c)
		{
			// Characters that can continue a name, number or reference; used both to find where a
			// word ends and to reject a parse that runs into more of a word.
			return char.IsLetterOrDigit(c) || c == '_' || c == '.' || c == '$' || c == '\\' || c == '?';
		}

		/*------------------------------------------------------------*/
		private static int WordEnd(string s, int p)
		{
			int j = p;
			if (s[j] == '[')
			{
				// 外部参照のブック番号 [1]
				int k = s.IndexOf(']', j);
				// An unclosed '[' runs to the end of the string.
				j = k < 0 ? s.Length : k + 1;
			}
			while (j < s.Length && IsWordChar(s[j]))
			{
				j++;
			}
			return j;
		}

		/*------------------------------------------------------------*/
		// 引用符（" または '、二つ重ねは引用符そのもの）の終わりの次
		private static int SkipQuoted(string s, int p)
		{
			char q = s[p];
			int j = p + 1;
			while (j < s.Length)
			{
				if (s[j] == q)
				{
					if (j + 1 < s.Length && s[j + 1] == q)
					{
						j += 2;
						continue;
					}
					return j + 1;
				}
				j++;
			}
			// An unclosed quote runs to the end of the string. Example: in 'It''s'!A1 the doubled
			// quote is stepped over and the index after the second single quote is returned.
			return s.Length;
		}

		/*------------------------------------------------------------*/
		private static Item NewText(string text)
		{
			Item it = new Item();
			it.text = text;
			return it;
		}

		/*------------------------------------------------------------*/
		// index 番目の参照の items での位置
		private int FindRef(int index)
		{
			int count = 0;
			for (int i = 0; i < items.Count; i++)
			{
				// The count is increased only for reference items, since && stops before count++
				// on text items.
				if (items[i].isRef && count++ == index)
				{
					return i;
				}
			}
			return -1;
		}

		/*------------------------------------------------------------*/
		// "Sheet1!"、"'Sheet 1'!" のシートの sheetId
		private int GetSheetId(string prefix)
		{
			if (bookData == null)
			{
				return -1;
			}
			// Drops the trailing '!', then the outer quotes, and turns doubled quotes into one, so
			// "'It''s'!" gives It's.
			string name = prefix.Substring(0, prefix.Length - 1);
			if (name.Length >= 2 && name[0] == '\'' && name[name.Length - 1] == '\'')
			{
				name = name.Substring(1, name.Length - 2).Replace("''", "'");
			}
			XlsxSheetData sheet = bookData.SelectSheet(name);
			return (sheet != null && sheet.worksheet != null) ? sheet.worksheet.ownSheetIndex : -1;
		}

		/*------------------------------------------------------------*/
		// sheetId のシートの "Sheet1!"（見つからなければ null）
		private string GetSheetPrefix(int sheetId)
		{
			XlsxSheetData sheet = bookData != null ? bookData.SelectSheetBySheetId(sheetId) : null;
			if (sheet == null)
			{
				return null;
			}
			// The name is formatted by XlsxShared.GetSheetNameString before the '!' is added.
			return XlsxShared.GetSheetNameString(sheet.name) + "!";
		}
	}
}

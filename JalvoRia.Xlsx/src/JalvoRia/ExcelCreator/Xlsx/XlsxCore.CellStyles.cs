/*
 * Reads cell data types and merge anchors, and applies cell styles and borders, for the current
 * sheet of the workbook held in xlsxBookInfo. A cell string such as cellString is turned into a
 * rectangle by CellToPosition. That string can be an A1 reference or range, a defined name, or a
 * keyword-prefixed variable name, optionally with an "_[x:y]" offset and a comma-separated tail.
 * SetCellStyles and WriteLine walk that tail one piece at a time. They send each piece either to
 * variable definitions on the sheet or to an inclusive rectangle. SetCellStyle then copies the
 * cell's current font, fill, alignment or protection, changes one attribute and writes it back.
 * Failures are recorded through SetError, and IsValid must succeed before book data is read.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Security.Cryptography;
using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// Xlsxコアクラス
	/// </summary>
	public partial class XlsxCore : IDisposable
	{
		#region メソッド

		/// <summary>
		/// 指定したセルのデータタイプ
		/// </summary>
		/// <param name="x">開始X位置</param>
		/// <param name="y">開始Y位置</param>
		/// <returns>
		/// 文字型:0(フォーマットが'@'の時)
		///		  数値:1
		///		  日付:2
		///		  時刻:3
		///		  論理:4
		///		  エラー:5)
		/// 読込み時は＝、書込み時は数値の型
		///		  数値(整数):long long (IncludeTypeで指定)
		///		  数値(浮動小数点):double
		/// </returns>
		public int GetDataType(int x, int y)
		{
			// With no workbook loaded, the result is 0 and IsValid has already recorded the
			// NowBook error.
			if (!IsValid( ))
			{
				return 0;
			}
			int dataType = 0;
			// A cell that has never been stored yields no CT_c and is reported as type 0.
			CT_c ct_c = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(x, y);
			if (ct_c == null)
			{
				return dataType;
			}
			XlsxCellValue xlsxCellValue = new XlsxCellValue();
			ct_c.GetCellValue(ref xlsxCellValue);
			// The value kind gives a provisional type: style-only (XFNO) 0, error 5, any numeric
			// kind 1. The cell's number format may then refine it, and every other value kind is
			// 0.
			switch (xlsxCellValue.valueType)
			{
				case XlsxCellValueType.XFNO:
				case XlsxCellValueType.Error:
				case XlsxCellValueType.Long:
				case XlsxCellValueType.Int64:
				case XlsxCellValueType.Double:
					if (xlsxCellValue.valueType == XlsxCellValueType.XFNO)
					{
						dataType = 0;
					}
					else if (xlsxCellValue.valueType == XlsxCellValueType.Error)
					{
						dataType = 5;
					}
					else
					{
						dataType = 1;
					}
					// The number format is found through the cell's xf. A missing xf leaves the
					// provisional type unchanged.
					CT_xf ct_xf = xlsxBookInfo.xlsxBookData.GetXf(xlsxCellValue.xfno);
					if (ct_xf != null)
					{
						XFKey xfKey = ct_xf.xfKey;
						CT_numFmt ct_numFmt = xlsxBookInfo.xlsxBookData.GetNumFmtId(xfKey.numFmtId);
						string s = "";
						// A numFmtId with no custom numFmt entry in the range 1.._MAX_BUILTINFMT
						// uses the built-in format text. Id 0, or an unknown id above the range,
						// leaves s empty.
						if (ct_numFmt == null && xfKey.numFmtId > 0 && xfKey.numFmtId <= XlsxCore._MAX_BUILTINFMT)
						{
							s = CT_numFmt.GetBuiltinNumFmt(xfKey.numFmtId);
						}
						else if (ct_numFmt != null)
						{
							s = ct_numFmt.numFmtKey.formatCode;
						}
						// The format code and the provisional type go to Tools.GetDataType, and
						// its result replaces the type; a null code keeps the provisional value.
						if (s != null)
						{
							dataType = Tools.GetDataType(s, dataType);
						}
					}
					break;
				default:
					dataType = 0;
					break;
			}
			return dataType;
		}
		/// <summary>
		/// セル結合範囲の先頭セル位置
		/// </summary>
		/// <param name="x">開始X位置</param>
		/// <param name="y">開始Y位置</param>
		/// <returns>現位置</returns>
		public Point GetMergeTop(int x, int y)
		{
			// The input position is the default result for every early exit and for a cell outside
			// all merges.
			Point point = new Point(x, y);
			if (!IsValid( ))
			{
				return point;
			}
			CT_c ct_c = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(x, y);
			if (ct_c == null)
			{
				return point;
			}
			XlsxCellValue xlsxCellValue = new XlsxCellValue();
			ct_c.GetCellValue(ref xlsxCellValue);
			// The cell must exist and have a resolvable xf before merges are searched. A position
			// with no stored cell returns itself even if it lies inside a merge.
			CT_xf ct_xf = xlsxBookInfo.xlsxBookData.GetXf(xlsxCellValue.xfno);
			if (ct_xf == null)
			{
				return point;
			}
			int mergeCellCount = xlsxBookInfo.xlsxSheetData.GetMergeCellCount();
			// The merge list is scanned in order, and the first range that
			// XlsxShared.IntersectRect reports as overlapping the one-cell rectangle (x,y,x,y)
			// supplies its top-left corner.
			for( int i=0; i<mergeCellCount; i++ )
			{
				int x1 = -1, y1 = -1, x2 = -1, y2 = -1;
				xlsxBookInfo.xlsxSheetData.GetMergeCell(i, ref x1, ref y1, ref x2, ref y2);
				if( XlsxShared.IntersectRect( x1, y1, x2, y2, x, y, x, y ) )
				{
					point.X = x1;
					point.Y = y1;
					return point;
				}
			}
			return point;
		}
		#endregion
		#region プライベートメソッド
		/// <summary>
		/// 初期化共通
		/// </summary>
		/// <param name="clearError">エラー番号クリアフラグ</param>
		void Initialize(bool clearError)
		{
			PositionToCell(0, 0, 0, 0);
			// The error number is reset only when asked, so a pending error can survive this
			// initialisation.
			if (clearError)
			{
				errorNo = ErrorNo.Success;
			}
		}

		/// <summary>
		/// ブック情報初期化
		/// </summary>
		/// <param name="bookInfo">ブック情報</param>
		void InitBookInfo(XlsxBookInfo bookInfo)
		{
			if (bookInfo == null)
			{
				return;
			}
			// Puts the book info back into the not-open state with default font settings. The zip
			// and book data are only dropped, not disposed; TermBookInfo handles disposal.
			bookInfo.openMode = OpenMode.NotOpen;
			bookInfo.sheetNo = 0;
			bookInfo.fileName = "";
			bookInfo.embedName = "";
			bookInfo.defaultFontName = XlsxInitial.DEFAULTFONTNAME;
			bookInfo.defaultFontPoint = 11.0;
			bookInfo.outStream = null;
			bookInfo.xlsxZip = null;
			bookInfo.xlsxBookData = null;
			bookInfo.xlsxSheetData = null;
			bookInfo.defaultColWidth = 0;
			bookInfo.defaultCharWidth = 0;
			bookInfo.initFormulaAnswer = false;
			bookInfo.fullCalcOnLoad = false;
		}
		/// <summary>
		/// ブック情報終了
		/// </summary>
		/// <param name="bookInfo">ブック情報</param>
		void TermBookInfo(XlsxBookInfo bookInfo)
		{
			if (bookInfo == null)
			{
				return;
			}
			// Each owned resource is disposed and then nulled, so a second TermBookInfo on the
			// same object skips it.
			if (bookInfo.xlsxZip != null)
			{
				bookInfo.xlsxZip.Dispose();
				bookInfo.xlsxZip = null;
			}
			if (bookInfo.xlsxBookData != null)
			{
				bookInfo.xlsxBookData.Dispose();
				bookInfo.xlsxBookData = null;
			}
			// Forces a collection after the book's data has been released.
			GC.Collect();
			bookInfo = null;
		}
		/// <summary>
		/// 実行可能かどうかチェック（デコード成功状態か？）
		/// </summary>
		/// <returns>チェック結果</returns>
		bool IsValid( )
		{
			// Only the workbook is checked here. Callers that touch xlsxSheetData test it
			// separately, as WriteLine does after this check.
			if ( xlsxBookInfo == null || xlsxBookInfo.xlsxBookData == null)
			{
				SetError(ErrorNo.NowBook);
				return false;
			}
			return true;
		}
		/// <summary>
		/// セルにX・Y位置加算
		/// </summary>
		/// <param name="cell">元データ</param>
		/// <param name="x">X位置</param>
		/// <param name="y">Y位置</param>
		/// <returns>元データ＋セルにX・Y位置加算</returns>
		string SetCell(string cell, int x, int y)
		{
			// Appends the offset suffix that CellToOffset reads back; zero offsets leave the name
			// unchanged. For example ("A1", 2, 3) becomes "A1_[2:3]".
			string s = cell;
			if( x != 0 || y != 0 )
			{
				s = string.Format("{0}_[{1}:{2}]", s, x, y );
			}
			return s;
		}
		/// <summary>
		/// 位置をセル位置に変換する
		/// </summary>
		/// <param name="sx">セル左位置</param>
		/// <param name="sy">セル上位置</param>
		/// <param name="ex">セル右位置</param>
		/// <param name="ey">セル下位置</param>
		/// <returns>セル位置</returns>
		string PositionToCell(int sx, int sy, int ex, int ey)
		{
			// Converts zero-based column/row numbers to A1 text with up to three column letters.
			// For example 0→"A", 25→"Z", 26→"AA" ((26/26-1)%26=0, 26%26=0), 701→"ZZ", and
			// 702→"AAA".
			int len = 0;
			char[] cells = new char[256];
			if (sx >= 702)
			{
				cells[len++] = (char)('A' + ((sx - 702) / 676));
			}
			if (sx >= 26)
			{
				cells[len++] = (char)('A' + ((sx / 26 - 1) % 26));
			}
			cells[len++] = (char)('A' + (sx % 26));

			// Rows are zero-based internally and are printed one-based.
			string s2 = string.Format("{0}", sy + 1);
			s2.CopyTo(0, cells, len, s2.Length);
			len += s2.Length;
			// An end column of -1 means a single cell; otherwise ":" and the end cell follow, so
			// (0,0,2,4) gives "A1:C5".
			if (ex == -1)
			{
				return new string(cells, 0, len);
			}

			cells[len++] = ':';

			if (ex >= 702)
			{
				cells[len++] = (char)('A' + ((ex - 702) / 676));
			}
			if (ex >= 26)
			{
				cells[len++] = (char)('A' + ((ex / 26 - 1) % 26));
			}

			cells[len++] = (char)('A' + (ex % 26));

			s2 = string.Format("{0}", ey + 1);
			s2.CopyTo(0, cells, len, s2.Length);
			len += s2.Length;

			return new string(cells, 0, len);
		}
		/// <summary>
		/// セルにセル位置を加算した位置を計算
		/// </summary>
		/// <param name="cell">セル名</param>
		/// <returns>セルに図形の相対位置から計算した図形の位置</returns>
		Point CellToOffset(string cell)
		{
			// Parses the "_[x:y]" suffix written by SetCell. With no suffix the offset is (0,0),
			// and non-numeric parts parse as 0.
			Point pos = new Point(0, 0);
			if (string.IsNullOrEmpty(cell))
			{
				return pos;
			}
			int xpos = cell.IndexOf("_[");
			if (xpos < 0)
			{
				return pos;
			}
			string s = cell.Substring(xpos + 2);
			xpos = s.IndexOf(":");
			if (xpos < 0)
			{
				return pos;
			}
			string s2 = s.Substring(0, xpos);
			int n = 0;
			int.TryParse(s2, out n);
			pos.X = n;
			s2 = s.Substring(xpos + 1);
			xpos = s2.IndexOf("]");
			// If "]" is missing, X has already been set but Y stays 0.
			if (xpos < 0)
			{
				return pos;
			}
			s2 = s2.Substring(0, xpos);
			n = 0;
			int.TryParse(s2, out n);
			pos.Y = n;
			return pos;
		}
		/// <summary>
		/// セル位置を数値位置に変換する
		/// </summary>
		/// <param name="bookData">ブックデータ情報</param>
		/// <param name="cell">セル位置</param>
		/// <param name="nextCell">次セル位置</param>
		/// <param name="varCell">変数名</param>
		/// <returns>数値位置</returns>
		Rectangle CellToPosition(XlsxBookData bookData, string cell, ref string nextCell, ref string varCell)
		{
			// In position mode the stored rectangle is returned as is, and nextCell and varCell
			// are not touched.
			if (cellMode == CellMode.Pos)
			{
				return cellRectangle;
			}
			Point offset = CellToOffset(cell);
			// Width and Height carry the end column and end row of a range, not a size. A value of
			// -1 means no end was given, and X/Y of -1 means unresolved.
			Rectangle position = new Rectangle(0, 0, -1, -1);
			int index = 0;
			nextCell = "";
			// A cell string starting with keyword names a variable. A null varCell makes the
			// result (-1,-1) at once. Otherwise varCell receives the name without its comma tail
			// or "_[" suffix, and X/Y receive only the offset.
			if (string.Compare(cell, 0, keyword, 0, keyword.Length) == 0)
			{
				if (varCell == null)
				{
					position.X = -1;
					position.Y = -1;
					return position;
				}
				index = cell.IndexOf(",");
				if (index >= 0)
				{
					nextCell = cell.Substring(index + 1);
				}
				if (index < 0)
				{
					index = cell.IndexOf("_[");
				}
				if (index >= 0)
				{
					cell = cell.Substring(0, index);
				}
				varCell = cell;
				position.X = offset.X;
				position.Y = offset.Y;
				return position;
			}
			// Letters build the column in base 26 with A=1, and digits build the row in base 10.
			// Both go into X/Y before a ':' and into Width/Height after it. For example "B3:D5"
			// builds X=2,Y=3,Width=4,Height=5, which becomes (1,2,3,4) after the one-based
			// adjustment below.
			string s = cell.ToUpper();
			bool fl = false;
			bool blank = true;
			for (index = 0; index < cell.Length; index++)
			{
				if (s[index] != ' ')
				{
					if (s[index] >= 'A' && s[index] <= 'Z')
					{
						blank = false;
						if (fl)
						{
							position.Width = position.Width * 26 + s[index] - 64;
						}
						else
						{
							position.X = position.X * 26 + s[index] - 64;
						}
						// A start column or row beyond the sheet limit marks the text as a name,
						// so it is looked up as a defined name instead.
						if (position.X > (_MAX_COLUMN+1))
						{
							blank = true;
						}
					}
					if (s[index] >= '0' && s[index] <= '9')
					{
						blank = false;
						if (fl)
						{
							position.Height = position.Height * 10 + s[index] - 48;
						}
						else
						{
							position.Y = position.Y * 10 + s[index] - 48;
						}
						if (position.Y > (_MAX_ROW+1))
						{
							blank = true;
						}
					}
					if (blank)
					{
						break;
					}
					// The ':' switches accumulation to the end cell and resets its -1 placeholders
					// to 0.
					if (s[index] == ':')
					{
						fl = true;
						position.Width = position.Height = 0;
					}
					// A comma or "_[" ends the reference. The text after a comma becomes nextCell,
					// and the suffix was already read as the offset.
					if (s[index] == ',' || (s[index] == '_' && index + 1 < s.Length && s[index + 1] == '['))
					{
						break;
					}
					// An underscore not followed by '[', a backslash, or any character above 255
					// treats the text as a defined name.
					if (s[index] == '_' || s[index] == '\\' || s[index] >= 256)
					{
						blank = true;
						break;
					}
				}
			}
			// Defined-name path. The comma tail or suffix is stripped, and the tail in this branch
			// is taken from the upper-cased copy. X/Y start at -1 so an unmatched name stays
			// unresolved.
			if (blank)
			{
				index = cell.IndexOf(",");
				if (index >= 0)
				{
					nextCell = s.Substring(index + 1);
				}
				else
				{
					nextCell = "";
				}
				if (index < 0)
				{
					index = cell.IndexOf("_[");
				}
				if (index >= 0)
				{
					s = s.Substring(0, index);
				}
				position.X = position.Y = -1;

				string name = s;
				DefinedNameKey definedNameKey = new DefinedNameKey();
				definedNameKey.name = name;
				definedNameKey.createMode = false;
				// The lookup first tries a name scoped to the current sheet, then repeats once
				// with localSheetId -1 for a workbook-level name.
				definedNameKey.localSheetId = xlsxBookInfo.sheetNo;
				int i;
				while (true)
				{
					i = bookData.SearchDefinedNameNo(definedNameKey);
					if (i >= 0)
					{
						CT_definedName definedNameNode = bookData.GetDefinedName(i);
						if (definedNameNode != null)
						{
							int nSheet = 1;
							int sx = -1;
							int sy = -1;
							int ex = -1;
							int ey = -1;
							FormulaCtrl formulaCtrl = new FormulaCtrl();
							// The name's formula text is parsed, and its first address is used
							// only when its sheet number equals the current sheet's sheetId. A
							// missing end copies the start, and the offset is added to all four
							// values.
							formulaCtrl.AnalysString(definedNameNode.nodeValue, null, xlsxBookInfo.xlsxBookData);
							bool first = formulaCtrl.GetFirstAddress(ref nSheet, ref sx, ref sy, ref ex, ref ey);
							if (first && int.Parse( xlsxBookInfo.xlsxSheetData.sheet.sheetId.value ) == nSheet)
							{
								position.X = sx;
								position.Y = sy;
								position.Width = ex;
								position.Height = ey;
								if (position.Width == -1)
								{
									position.Width = position.X;
								}
								if (position.Height == -1)
								{
									position.Height = position.Y;
								}
								position.X += offset.X;
								position.Y += offset.Y;
								position.Width += offset.X;
								position.Height += offset.Y;
								break;
							}
						}
					}
					if (definedNameKey.localSheetId == -1)
					{
						break;
					}
					definedNameKey.localSheetId = -1;
				}
			}
			else
			{
				// A1 path: the one-based values become zero-based and the offset is added. The end
				// is adjusted only when ':' was seen; otherwise Width/Height stay -1 for a single
				// cell.
				position.X += offset.X - 1;
				position.Y += offset.Y - 1;
				if (fl)
				{
					position.Width += offset.X - 1;
					position.Height += offset.Y - 1;
				}
				// The text after a comma is handed back as nextCell for the caller's loop over
				// pieces.
				if (index < cell.Length && s[index] == ',')
				{
					nextCell = cell.Substring(index + 1);
				}
			}
			return position;
		}
		/// <summary>
		/// 現在位置を求める
		/// </summary>
		/// <param name="bookData">ブックデータ情報</param>
		/// <param name="x">X位置</param>
		/// <param name="y">Y位置</param>
		/// <returns>成功／失敗</returns>
		bool GetCurrentPos(XlsxBookData bookData, ref int x, ref int y)
		{
			// Needs an open sheet; without one the NowSheet error is set.
			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NowSheet);
				return false;
			}
			string cell = cellString;
			string nextCell = "";
			// With these arguments, the variable name CellToPosition extracts arrives in the local
			// nextCell, and the tail after a comma arrives in cell. A non-empty nextCell therefore
			// means the position named a variable.
			Rectangle position = CellToPosition(bookData, cell, ref cell, ref nextCell);
			if (!string.IsNullOrEmpty(nextCell))
			{
				int varIndex = -1;
				int count = -1;
				// The first definition of the variable that is a cell, or has no txBody, gives the
				// position: its start plus the offset. The result is whether the variable was
				// found, even if no definition matched and x/y stay unchanged.
				bool valid = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(nextCell, ref varIndex, ref count);
				if (valid)
				{
					for (int i = 0; i < count; i++)
					{
						XlsxVarNameDef varName = xlsxBookInfo.xlsxSheetData.GetVarNameDef(varIndex + i);
						if (varName.txtBoxId == 0 ||     // セルの場合
							varName.txBody == null)      // テキストボックスの場合
						{
							x = varName.sx + position.X;
							y = varName.sy + position.Y;
							break;
						}
					}
				}
				return valid;
			}
			// A resolved A1 or defined-name start is returned directly, and (-1,-1) reports
			// failure.
			x = position.X;
			y = position.Y;
			if (position.X == -1 && position.Y == -1)
			{
				return false;
			}
			return true;
		}
		/// <summary>
		/// セルの範囲を求める
		/// </summary>
		/// <returns>範囲</returns>
		Rectangle GetCellScope()
		{
			Rectangle rectangle = new Rectangle(-1, -1, -1, -1);
			string s1 = null, s2 = null;
			// A null varCell makes variable strings come back as (-1,-1) at once, which sends them
			// to GetCurrentPos below. That same fallback covers unresolved names.
			rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellString, ref s1, ref s2);
			if (rectangle.X == -1 || rectangle.Y == -1)
			{
				int x = 0, y = 0;
				GetCurrentPos(xlsxBookInfo.xlsxBookData, ref x, ref y);
				rectangle.X = x;
				rectangle.Y = y;
			}
			// A missing end collapses to the start, so a single cell gives a rectangle whose
			// Width/Height equal X/Y.
			if (rectangle.Width == -1)
			{
				rectangle.Width = rectangle.X;
			}
			if (rectangle.Height == -1)
			{
				rectangle.Height = rectangle.Y;
			}
			return rectangle;
		}
		/// <summary>
		/// セルの位置を取得する
		/// </summary>
		/// <param name="cell">セル位置</param>
		/// <returns>位置</returns>
		Size GetCellPosition(string cell)
		{
			Size position = new Size(-1, -1);
			int x = -1, y = -1, no = 0;
			// XlsxShared.A1toXY does the parsing, Width holds the column and Height the row, and
			// its third output is ignored.
			XlsxShared.A1toXY(cell, ref x, ref y, ref no);
			position.Width = x;
			position.Height = y;
			return position;
		}
		/// <summary>
		/// セルの書式を設定する
		/// </summary>
		/// <param name="cellStyles">書式種類</param>
		/// <param name="s">文字書式</param>
		/// <param name="dbl">倍精度書式</param>
		/// <param name="val">整数書式</param>
		void SetCellStyles(CellStyles cellStyles, string s, double dbl, int val)
		{
			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NowSheet);
				return;
			}
			// Each pass handles one comma-separated piece of cellString, and the nextCell produced
			// by CellToPosition feeds the next pass. The loop stops after the first recorded
			// error.
			string cell = cellString;
			string nextCell = "";
			string varCell = "";
			ErrorNo error = ErrorNo.Success;
			bool valid = false;
			// One XFKey instance is passed to every SetCellStyle call of this operation.
			XFKey xfKey = new XFKey();
			do
			{
				if (!string.IsNullOrEmpty(nextCell))
				{
					cell = nextCell;
				}
				Rectangle position = CellToPosition(xlsxBookInfo.xlsxBookData, cell, ref nextCell, ref varCell);
				// Merging needs a real range. A missing end, or a start equal to the end, sets
				// CellMerge and returns, leaving later pieces unprocessed.
				if (cellStyles == CellStyles.MergeCells)
				{
					if (position.Width == -1 || (position.X == position.Width && position.Y == position.Height))
					{
						SetError(ErrorNo.CellMerge);
						return;
					}
				}
				// Variable path: it is refused with VarValue in streaming mode. Each cell-type
				// definition is styled at its start plus the offset. An unknown variable or a
				// failed style gives VarOpen, and varCell is cleared so the next piece is parsed
				// afresh.
				if (!string.IsNullOrEmpty(varCell))
				{
					if (streamMode == StreamMode.On)
					{
						SetError(ErrorNo.VarValue);
						return;
					}
					int varIndex = -1;
					int count = -1;
					valid = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(varCell, ref varIndex, ref count);
					if (valid)
					{
						for (int i = 0; i < count; i++)
						{
							XlsxVarNameDef varName = xlsxBookInfo.xlsxSheetData.GetVarNameDef(varIndex + i);
							if (varName.txtBoxId == 0 ||     // セルの場合
								varName.txBody == null)      // テキストボックスの場合
							{
								valid = SetCellStyle(xlsxBookInfo.xlsxSheetData,
													varName.sx + position.X, varName.sy + position.Y, -1, -1,
													cellStyles, s, dbl, val, xfKey);
								if (!valid)
								{
									break;
								}
							}
						}
					}
					if (!valid)
					{
						error = ErrorNo.VarOpen;
					}
					varCell = "";
				}
				else
				{
					// Out-of-range or unresolved positions set NowPos and return. Styles already
					// applied to earlier pieces remain.
					if (position.X == -1 || position.Y == -1 || position.X > XlsxCore._MAX_COLUMN || position.Y > XlsxCore._MAX_ROW)
					{
						SetError(ErrorNo.NowPos);
						return;
					}
					if (position.Height == -1)
					{
						position.Height = position.Y;
					}
					if (position.Width == -1)
					{
						position.Width = position.X;
					}
					if (cellStyles == CellStyles.MergeCells)
					{
						// SetMergeCell receives true when val is 0 and false for any other value.
						xlsxBookInfo.xlsxSheetData.SetMergeCell(position.X, position.Y, position.Width, position.Height, val == 0 ? true : false);
					}
					else
					{
						// Cells are styled row by row across the inclusive range, so B2:C3 visits
						// (1,1),(2,1),(1,2),(2,2). The first failure stops both loops and records
						// VarNull.
						for (int rp = position.Y; rp <= position.Height; rp++)
						{
							for (int cp = position.X; cp <= position.Width; cp++)
							{
								valid = SetCellStyle(xlsxBookInfo.xlsxSheetData, cp, rp, -1, -1, cellStyles, s, dbl, val, xfKey);
								if (!valid)
								{
									break;
								}
							}
							if (!valid)
							{
								break;
							}
						}
						if (!valid)
						{
							error = ErrorNo.VarNull;
						}
					}
				}
			}
			while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.Success);
			// The final result, Success included, is passed to SetError.
			SetError(error);
		}
		/// <summary>
		/// セルの書式を設定する
		/// </summary>
		/// <param name="sheetData">シートデータ情報</param>
		/// <param name="sx">セル左位置</param>
		/// <param name="sy">セル上位置</param>
		/// <param name="ex">セル右位置（省略／未使用時-1	※範囲指定時のみ使用</param>
		/// <param name="ey">セル下位置（省略／未使用時-1	※範囲指定時のみ使用</param>
		/// <param name="cellStyles">書式種類</param>
		/// <param name="s">文字書式</param>
		/// <param name="dbl">倍精度書式</param>
		/// <param name="val">整数書式</param>
		/// <param name="xfKey">(>=0x06:ダイアグラム線、それ以外:無視)</param>
		/// <returns>成功／失敗</returns>
		bool SetCellStyle(XlsxSheetData sheetData, int sx, int sy, int ex, int ey, CellStyles cellStyles, string s, double dbl, int val, XFKey xfKey)
		{
			// Missing end coordinates fall back to the start; every call in this document passes
			// -1, so one cell is styled.
			if (ex == -1)
			{
				ex = sx;
			}
			if (ey == -1)
			{
				ey = sy;
			}
			FontKey fontKey = null;
			FillKey fillKey = null;
			AlignmentKey alignmentKey = null;
			ProtectionKey protectionKey = null;
			int xf = 0;
			// The current style is the cell's internals value when the cell exists and that value
			// is not -1; otherwise xf 0 is used.
			CT_c ct_c = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(sx, sy);
			if (ct_c != null && ct_c.internals != -1)
			{
				xf = ct_c.internals;
			}
			CT_xf ct_xf = xlsxBookInfo.xlsxBookData.GetXf(xf);
			// These range tests depend on the declaration order of CellStyles. The current font is
			// copied with its scheme cleared, and a missing font or fill returns false, which
			// callers record as an error.
			if (cellStyles >= CellStyles.FontName && cellStyles <= CellStyles.FontULine)
			{
				int fontNo = ct_xf != null ? ct_xf.xfKey.fontId : 0;
				CT_font ct_font = xlsxBookInfo.xlsxBookData.GetFont(fontNo);
				if (ct_font == null)
				{
					return false;
				}
				fontKey = new FontKey();
				ct_font.fontKey.CopyTo(ref fontKey);
				fontKey.attr.scheme = -1;
			}
			if (cellStyles >= CellStyles.Pattern && cellStyles <= CellStyles.BackColor)
			{
				int fillNo = ct_xf != null ? ct_xf.xfKey.fillId : 0;
				CT_fill ct_fill = xlsxBookInfo.xlsxBookData.GetFill(fillNo);
				if (ct_fill == null)
				{
					return false;
				}
				fillKey = new FillKey();
				ct_fill.fillKey.CopyTo(ref fillKey);
			}
			if (cellStyles >= CellStyles.HorizontalAlignment && cellStyles <= CellStyles.ShrinkToFit)
			{
				alignmentKey = new AlignmentKey();
				if (ct_xf != null && ct_xf.xfKey.alignmentKey != null)
				{
					ct_xf.xfKey.alignmentKey.CopyTo(ref alignmentKey);
				}
			}
			// The existing protection is copied only when bit 32 of ApplyFlags is set; otherwise a
			// fresh key is used.
			if (cellStyles == CellStyles.Locked)
			{
				protectionKey = new ProtectionKey();
				if (ct_xf != null && (ct_xf.xfKey.ApplyFlags & 32) != 0)
				{
					ct_xf.xfKey.protectionKey.CopyTo(ref protectionKey);
				}
			}
			ColorDefine color = null;
			switch (cellStyles)
			{
				case CellStyles.FontName:
					fontKey.name = s;
					xlsxBookInfo.xlsxSheetData.SetFont(sx, sy, ex, ey, fontKey);
					break;
				case CellStyles.FontPoint:
					fontKey.attr.sz = dbl;
					xlsxBookInfo.xlsxSheetData.SetFont(sx, sy, ex, ey, fontKey);
					break;
				// IsIndex values go through the palette: entry 0 becomes auto with value 0, and
				// other entries become indexed. Any other value is stored as RGB.
				case CellStyles.FontColor:
					color = new ColorDefine();
					if (IsIndex(val))
					{
						uint index = GetColorPal(val);
						if (index == 0)
						{
							color.Set_auto(index);
						}
						else
						{
							color.Set_indexed(index);
						}
					}
					else
					{
						color.Set_rgb((uint)val);
					}
					fontKey.attr.col = color;
					xlsxBookInfo.xlsxSheetData.SetFont(sx, sy, ex, ey, fontKey);
					break;
				// val is a bit set: 0 clears bold, italic, strike and vertical alignment. Bit 1
				// sets b, 2 sets i and 4 sets strike, each to the whole val (val 3 sets b and i to
				// 3). Bit 8 sets superscript and bit 16 subscript, and subscript wins when both
				// are set. Clear bits leave copied attributes alone.
				case CellStyles.FontStyle:
					if (val == 0)
					{
						fontKey.attr.b = 0;
						fontKey.attr.i = 0;
						fontKey.attr.strike = 0;
						fontKey.attr.vertAlign = 0;
					}
					else
					{
						if ((val & 0x0001) != 0)
						{
							fontKey.attr.b = val;
						}
						if ((val & 0x0002) != 0)
						{
							fontKey.attr.i = val;
						}
						if ((val & 0x0004) != 0)
						{
							fontKey.attr.strike = val;
						}
						if ((val & 0x0008) != 0)
						{
							fontKey.attr.vertAlign = ST_VerticalAlignRun.GetIndex("superscript");
						}
						if ((val & 0x0010) != 0)
						{
							fontKey.attr.vertAlign = ST_VerticalAlignRun.GetIndex("subscript");
						}
					}
					xlsxBookInfo.xlsxSheetData.SetFont(sx, sy, ex, ey, fontKey);
					break;
				case CellStyles.FontULine:
					fontKey.attr.u = val;
					xlsxBookInfo.xlsxSheetData.SetFont(sx, sy, ex, ey, fontKey);
					break;
				case CellStyles.Format:
					NumFmtKey numFmtKey = new NumFmtKey();
					numFmtKey.formatCode = s;
					xlsxBookInfo.xlsxSheetData.SetNumFmt(sx, sy, ex, sy, numFmtKey);
					break;
				case CellStyles.Pattern:
					// Patterns outside 1..19 become 1. Switching from another pattern to 1 swaps
					// the foreground and background colours.
					int pattern = GetPattern(val);
					if (pattern < 1 || pattern > 19)
					{
						pattern = 1;
					}
					if (fillKey.attr.patternType != 1 && pattern == 1)
					{
						color = fillKey.attr.fgcol;
						fillKey.attr.fgcol = fillKey.attr.bgcol;
						fillKey.attr.bgcol = color;
					}
					fillKey.attr.patternType = pattern;
					xlsxBookInfo.xlsxSheetData.SetFill(sx, sy, ex, ey, fillKey);
					break;
				// ForeColor does nothing while patternType is 1, yet still returns true. Palette
				// entry 0 becomes auto with value 1 here.
				case CellStyles.ForeColor:
					if (fillKey.attr.patternType != 1)
					{
						color = new ColorDefine();
						if (IsIndex(val))
						{
							uint index = GetColorPal(val);
							if (index == 0)
							{
								color.Set_auto(1);
							}
							else
							{
								color.Set_indexed(index);
							}
						}
						else
						{
							color.Set_rgb((uint)val);
						}
						// For patternType 2 the new colour goes to bgcol. fgcol becomes indexed 65
						// when bgcol has no valid flags or the palette entry is 0, and otherwise
						// takes the previous bgcol.
						if (fillKey.attr.patternType == 2)
						{
							if (fillKey.attr.bgcol.validFlgs == 0 || GetColorPal(val) == 0)
							{
								fillKey.attr.fgcol.Set_indexed(65);
							}
							else
							{
								fillKey.attr.fgcol = fillKey.attr.bgcol;
							}
							fillKey.attr.bgcol = color;
						}
						else
						{
							fillKey.attr.fgcol = color;
						}
						xlsxBookInfo.xlsxSheetData.SetFill(sx, sy, ex, ey, fillKey);
					}
					break;
				case CellStyles.BackColor:
					color = new ColorDefine();
					if (IsIndex(val))
					{
						uint index = GetColorPal(val);
						if (index == 0)
						{
							color.Set_auto(1);
						}
						else
						{
							color.Set_indexed(index);
						}
					}
					else
					{
						color.Set_rgb((uint)val);
					}
					// Patterns up to 2 are switched to "solid": the old foreground moves to the
					// background and the new colour becomes the foreground. Other patterns only
					// replace the background.
					if (fillKey.attr.patternType <= 2)
					{
						fillKey.attr.patternType = ST_PatternType.GetIndex("solid");
						fillKey.attr.bgcol = fillKey.attr.fgcol;
						fillKey.attr.fgcol = color;
					}
					else
					{
						fillKey.attr.bgcol = color;
					}
					xlsxBookInfo.xlsxSheetData.SetFill(sx, sy, ex, ey, fillKey);
					break;
				case CellStyles.HorizontalAlignment:
					// Values from 20 map to alignment index val-19, so 20 gives 1. Smaller values
					// mean left alignment with that indent, so 3 gives left with indent 3.
					if (val >= 20)
					{
						alignmentKey.horizontal = val - 20 + 1;
					}
					else
					{
						alignmentKey.horizontal = ST_HorizontalAlignment.GetIndex("left");
						alignmentKey.indent = val;
					}
					xlsxBookInfo.xlsxSheetData.SetAlignment(sx, sy, ex, ey, alignmentKey);
					break;
				case CellStyles.VerticalAlignment:
					alignmentKey.vertical = val;
					xlsxBookInfo.xlsxSheetData.SetAlignment(sx, sy, ex, ey, alignmentKey);
					break;
				case CellStyles.Orientation:
					switch ((Orientation)val)
					{
						case Orientation.渦巻文字:
							alignmentKey.textRotation = 0;
							break;
						case Orientation.縦書き:
							alignmentKey.textRotation = 255;
							break;
						case Orientation.縦書き左90度:
							alignmentKey.textRotation = 90;
							break;
						case Orientation.縦書き右90度:
							alignmentKey.textRotation = 180;
							break;
						default:
							// Rotation keeps -90..90 and 100..103, and other values become 0.
							// Negative angles map to |val-90|, so -45 becomes 135 and -90 becomes
							// 180.
							if (val < -90 || (val > 90 && val < 100) || val > 103)
							{
								val = 0;
							}
							if( val < 0 )
							{
								val = Math.Abs(val - 90);
							}
							alignmentKey.textRotation = val;
							break;
					}
					xlsxBookInfo.xlsxSheetData.SetAlignment(sx, sy, ex, ey, alignmentKey);
					break;
				case CellStyles.WrapText:
					// Any non-zero val is stored as 1.
					alignmentKey.wrapText = val == 0 ? 0 : 1;
					xlsxBookInfo.xlsxSheetData.SetAlignment(sx, sy, ex, ey, alignmentKey);
					break;
				case CellStyles.ShrinkToFit:
					alignmentKey.shrinkToFit = val == 0 ? 0 : 1;
					xlsxBookInfo.xlsxSheetData.SetAlignment(sx, sy, ex, ey, alignmentKey);
					break;
				case CellStyles.Locked:
					protectionKey.locked = val == 0 ? 0 : 1;
					// Marks the protection key as set so SetProtection writes it.
					protectionKey.valid = 1;
					xlsxBookInfo.xlsxSheetData.SetProtection(sx, sy, ex, ey, protectionKey);
					break;
				default:
					break;
			}
			// true is also returned for style kinds with no case here.
			return true;
		}
		/// <summary>
		/// 線を書き出す
		/// </summary>
		/// <param name="cellStyles">書式種類</param>
		/// <param name="borderStyle">線スタイル</param>
		/// <param name="borderColor">線の色</param>
		void WriteLine(CellStyles cellStyles, BorderStyle borderStyle, int borderColor)
		{
			// Needs both a loaded workbook and a current sheet.
			if (!IsValid( ))
			{
				return;
			}
			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NowSheet);
				return;
			}
			string cell = cellString;
			string nextCell = "";
			string varCell = "";
			ErrorNo error = ErrorNo.Success;
			bool valid = false;
			BorderDefine borderDefine = new BorderDefine();
			// The border colour is built once for all pieces. Palette entry 0 becomes auto with
			// value 0, other entries become indexed, and non-index values become RGB.
			if (IsIndex(borderColor))
			{
				uint colorIndex = GetColorPal(borderColor);
				if (colorIndex == 0)
				{
					borderDefine.col.Set_auto(colorIndex);
				}
				else
				{
					borderDefine.col.Set_indexed(colorIndex);
				}
			}
			else
			{
				borderDefine.col.Set_rgb((uint)borderColor);
			}
			// The sheet's style number is the mapped line type plus one.
			borderDefine.styleNo = GetLineType((int)borderStyle) + 1;
			// Pieces are processed as in SetCellStyles. A missing end collapses to the start
			// before either branch runs.
			do
			{
				if (!string.IsNullOrEmpty(nextCell))
				{
					cell = nextCell;
				}
				Rectangle position = CellToPosition(xlsxBookInfo.xlsxBookData, cell, ref nextCell, ref varCell);
				if (position.Height == -1)
				{
					position.Height = position.Y;
				}
				if (position.Width == -1)
				{
					position.Width = position.X;
				}
				if (!string.IsNullOrEmpty(varCell))
				{
					int varIndex = -1;
					int count = -1;
					valid = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(varCell, ref varIndex, ref count);
					if (valid)
					{
						for (int i = 0; i < count; i++)
						{
							XlsxVarNameDef varName = xlsxBookInfo.xlsxSheetData.GetVarNameDef(varIndex + i);
							if (varName.txtBoxId == 0 ||     // セルの場合
								varName.txBody == null)      // テキストボックスの場合
							{
								// Each cell-type variable definition gets a one-cell border at its
								// start plus the offset. A failure ends the scan and records
								// VarOpen.
								int sx = position.X + varName.sx;
								int sy = position.Y + varName.sy;
								switch (cellStyles)
								{
									case CellStyles.LineLeft:
										valid = xlsxBookInfo.xlsxSheetData.LeftLine(sx, sy, sx, sy, borderDefine);
										break;
									case CellStyles.LineTop:
										valid = xlsxBookInfo.xlsxSheetData.OverLine(sx, sy, sx, sy, borderDefine);
										break;
									case CellStyles.LineRight:
										valid = xlsxBookInfo.xlsxSheetData.RightLine(sx, sy, sx, sy, borderDefine);
										break;
									case CellStyles.LineBottom:
										valid = xlsxBookInfo.xlsxSheetData.UnderLine(sx, sy, sx, sy, borderDefine);
										break;
									case CellStyles.LineRightUp:
										// LineRightUp passes 2 and LineLeftUp passes 1 as the
										// diagonal kind.
										valid = xlsxBookInfo.xlsxSheetData.DiagLine(sx, sy, sx, sy, borderDefine, 2);
										break;
									case CellStyles.LineLeftUp:
										valid = xlsxBookInfo.xlsxSheetData.DiagLine(sx, sy, sx, sy, borderDefine, 1);
										break;
									default:
										break;
								}
								if (!valid)
								{
									break;
								}
							}
						}
					}
					if (!valid)
					{
						error = ErrorNo.VarOpen;
					}
					varCell = "";
				}
				else
				{
					// A range piece passes its whole inclusive rectangle to the sheet's line
					// method in one call.
					switch (cellStyles)
					{
						case CellStyles.LineLeft:
							valid = xlsxBookInfo.xlsxSheetData.LeftLine(position.X, position.Y, position.Width, position.Height, borderDefine);
							break;
						case CellStyles.LineTop:
							valid = xlsxBookInfo.xlsxSheetData.OverLine(position.X, position.Y, position.Width, position.Height, borderDefine);
							break;
						case CellStyles.LineRight:
							valid = xlsxBookInfo.xlsxSheetData.RightLine(position.X, position.Y, position.Width, position.Height, borderDefine);
							break;
						case CellStyles.LineBottom:
							valid = xlsxBookInfo.xlsxSheetData.UnderLine(position.X, position.Y, position.Width, position.Height, borderDefine);
							break;
						case CellStyles.LineRightUp:
							valid = xlsxBookInfo.xlsxSheetData.DiagLine(position.X, position.Y, position.Width, position.Height, borderDefine, 2);
							break;
						case CellStyles.LineLeftUp:
							valid = xlsxBookInfo.xlsxSheetData.DiagLine(position.X, position.Y, position.Width, position.Height, borderDefine, 1);
							break;
						default:
							break;
					}
					// A failed line call records VarNull, which ends the loop over pieces before
					// SetError reports it.
					if (!valid)
					{
						error = ErrorNo.VarNull;
					}
				}
			}
			while (!string.IsNullOrEmpty(nextCell) && error == ErrorNo.Success);
			SetError(error);
		}
		#endregion
	}
}

/*
 * Pos and Cell only record the target in the shared fields cellMode, cellRectangle and cellString,
 * and return the same object so calls can be chained. Value later re-resolves cellString through
 * CellToPosition against the book data. It reads that cell from the current sheet and maps the
 * stored value type to a boxed CLR value.
 */
using System;
using System.Drawing;
using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator.Xlsx
{
	public partial class XlsxCore : IDisposable
	{
		/// <summary>
		/// 対象のセルを座標で指定します。
		/// </summary>
		/// <param name="x">X位置</param>
		/// <param name="y">Y位置</param>
		/// <returns>指定したセルを対象とするブック</returns>
		public XlsxCore Pos(int x, int y)
		{
			return Pos(x, y, -1, -1);
		}
		/// <summary>
		/// 対象のセル範囲を座標で指定します。
		/// </summary>
		/// <param name="sx">セル左位置</param>
		/// <param name="sy">セル上位置</param>
		/// <param name="ex">セル右位置（単一セルは-1）</param>
		/// <param name="ey">セル下位置（単一セルは-1）</param>
		/// <returns>指定したセル範囲を対象とするブック</returns>
		public XlsxCore Pos(int sx, int sy, int ex, int ey)
		{
			cellMode = CellMode.Pos;
			// Width and Height carry the end column and row, not a size; -1 in both marks a single
			// cell.
			cellRectangle = new Rectangle(sx, sy, ex, ey);
			// cellString is filled here too because Value resolves only cellString, so a Pos
			// selection and a Cell selection are read the same way.
			cellString = PositionToCell(sx, sy, ex, ey);
			return this;
		}
		/// <summary>
		/// 対象のセルをセル位置の文字列で指定します。
		/// </summary>
		/// <param name="cell">セル位置（"A1"、"B2:D4"、"**変数名"、名前、","区切りで複数）</param>
		/// <returns>指定したセルを対象とするブック</returns>
		public XlsxCore Cell(string cell)
		{
			cellMode = CellMode.Cell;
			cellString = cell;
			return this;
		}
		/// <summary>
		/// 今アクティブなシートに指定したセル座標の値を取得します。
		/// </summary>
		public Object Value
		{
			get
			{
				if (IsValid() == false) return null;
				// カレントシートが無い場合は処理を抜ける
				if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return null; }
				string cellStr = this.cellString;
				string cellId = null;
				string nextCellName = null;
				// Only X and Y of the result are used below, so for a range such as "B2:D4" only
				// the top-left cell is read.
				Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref cellId, ref nextCellName);

				CT_c readCell = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(rectangle.X, rectangle.Y);
				if (readCell == null) return null;

				Object buff = null;
				XlsxCellValue val = new XlsxCellValue();
				readCell.GetCellValue(ref val);
				try
				{
					switch (val.valueType)
					{
						case XlsxCellValueType.Int64:
							buff = val.i64Val;
							break;
						case XlsxCellValueType.Long:
							buff = val.lVal;
							break;
						case XlsxCellValueType.Double:
						// Error cells come back through dblVal, just as doubles do.
						case XlsxCellValueType.Error:
							buff = val.dblVal;
							break;
						case XlsxCellValueType.String:
							buff = val.s;
							break;
						case XlsxCellValueType.FormulaS:
							buff = val.strVal;
							break;
						case XlsxCellValueType.DateString:
							// DateTime.Parse can throw on text it cannot read; the catch then
							// records cmErrorStringConvert and null is returned. Value types with
							// no case here also give null.
							buff = DateTime.Parse(val.s);
							break;
					}
				}
				catch
				{
					SetError(ErrorNo.cmErrorStringConvert);
				}
				return buff;
			}
		}
	}
}

/*
 * Gives XlsxCore members that take lengths in the unit set by ScaleMode. ToMillimeter converts
 * those lengths to millimeters, which are then truncated to whole millimeters for margins or
 * rounded to 96-DPI pixels for images. Attr and Drawing return the same instance, so chained calls
 * act on the same selection. The style setters forward to SetCellStyles.
 */
using System;
using System.Drawing;

namespace JalvoRia.ExcelCreator.Xlsx
{
	public partial class XlsxCore
	{
		// 位置・サイズの単位（1:twip 2:ポイント 5:インチ 6:ミリ 7:センチ）
		int scaleMode = 6;

		/// <summary>テンプレートを開き、CloseBook(true) で fileName に保存する</summary>
		public int OpenBook(string fileName, string templateName)
		{
			return OpenBook(fileName, templateName, null, ref workBookInfo);
		}

		/// <summary>シートをコピーする（シート名は自動）</summary>
		public void CopySheet(int sheetNo, int insertPosition)
		{
			CopySheet(sheetNo, insertPosition, null);
		}

		/// <summary>印刷マージン（ScaleMode の単位）</summary>
		public void Margin(double left, double right, double top, double bottom)
		{
			// Each value is truncated after conversion: with ScaleMode 5, a 1-inch margin becomes
			// 25.4 mm and then 25.
			SetMargin((int)ToMillimeter(left), (int)ToMillimeter(right), (int)ToMillimeter(top), (int)ToMillimeter(bottom));
		}

		public int ScaleMode
		{
			get { return scaleMode; }
			set { scaleMode = value; }
		}

		/// <summary>
		/// Twips are 1/1440 inch and points are 1/72 inch, hence the factors of 25.4.
		/// </summary>
		double ToMillimeter(double value)
		{
			switch (scaleMode)
			{
				case 1: return value * 25.4 / 1440;
				case 2: return value * 25.4 / 72;
				case 5: return value * 25.4;
				case 7: return value * 10;
				default: return value;
			}
		}

		int ToPixel(double value)
		{
			// At 96 pixels per inch, 10 mm gives 10 * 96 / 25.4 = 37.8, which rounds to 38.
			return (int)Math.Round(ToMillimeter(value) * 96 / 25.4);
		}

		/// <summary>選択位置の属性（ブック自身）</summary>
		public XlsxCore Attr
		{
			get { return this; }
		}

		/// <summary>選択位置の図形（ブック自身）</summary>
		public XlsxCore Drawing
		{
			get { return this; }
		}

		public string FontName
		{
			set { SetCellStyles(CellStyles.FontName, value, 0, 0); }
		}

		public double FontPoint
		{
			set { SetCellStyles(CellStyles.FontPoint, null, value, 0); }
		}

		public HorizontalAlignment HorizontalAlignment
		{
			set { SetCellStyles(CellStyles.HorizontalAlignment, null, 0, (int)value); }
		}

		public VerticalAlignment VerticalAlignment
		{
			set { SetCellStyles(CellStyles.VerticalAlignment, null, 0, (int)value); }
		}

		public bool MergeCells
		{
			set { SetCellStyles(CellStyles.MergeCells, null, 0, value ? 1 : 0); }
		}

		/// <summary>選択行の改ページ</summary>
		public bool Break
		{
			set
			{
				if (!IsValid())
				{
					return;
				}
				// The row comes from the selected cell scope. A Y of -1 means no row could be
				// resolved.
				Rectangle rect = GetCellScope();
				if (rect.Y == -1)
				{
					SetError(ErrorNo.ParsePositionError);
					return;
				}
				xlsxBookInfo.xlsxSheetData.SetRowBreak(rect.Y, !value);
			}
		}

		/// <summary>選択セルを基点に (x1, y1)-(x2, y2)（ScaleMode の単位）へ画像を貼る</summary>
		public void AddImage(string fileName, double x1, double y1, double x2, double y2)
		{
			AddImage(fileName, x1, y1, x2, y2, x2 - x1, y2 - y1);
		}

		public void AddImage(string fileName, double x1, double y1, double x2, double y2, double width, double height)
		{
			DrawValue drawValue = new DrawValue();
			drawValue.islnNoFill = true;
			AddImage(fileName, ToPixel(x1), ToPixel(y1), -1, -1, ToPixel(width), ToPixel(height), drawValue, 0, -1, null);
		}
	}
}

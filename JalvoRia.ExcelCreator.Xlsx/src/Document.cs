/*
 * Reads a workbook through XlsxCore and turns each sheet into a ViewData record, while the cell
 * and text-box strings go into one in-memory binary stream. ViewData keeps only positions into
 * that stream (CellData.pos, shapeText.pos). Readers later Seek to a position and read it back
 * with Read, GetTextInfoCount and ReadTextInfo, in the same order WriteCell and WriteTextInfo
 * wrote it. SetViewData must run first, and it releases any earlier book and stream. WriteCell
 * appends attribute variants while sheets are read, so all sheets get the final attribute array
 * only after the last sheet. Close drops the book but keeps the stream; Dispose drops both.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using JalvoRia.ExcelCreator;
using JalvoRia.Xlsx;
using ImageType = JalvoRia.PDF.Objects.ImageObject.ImageType;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// ブックを XlsxCore で読み、シートごとの描画データ（ViewData）と、セル・図形の文字列を
	/// 入れたデータ（Seek/Read で読む）を作る。PDF の設定も持つ。
	/// </summary>
	public class Document : IDisposable
	{
		/// <summary>用紙サイズ番号 1～13 の大きさ（縦置きの幅・高さ、0.1mm）</summary>
		private static readonly int[,] paperSizes = {
			{ 2159, 2794 }, { 2159, 2794 }, { 2794, 4318 }, { 4318, 2794 }, { 2159, 3556 }, { 1397, 2159 }, { 1842, 2667 },
			{ 2970, 4200 }, { 2100, 2970 }, { 2100, 2970 }, { 1480, 2100 }, { 2570, 3640 }, { 1820, 2570 },
		};

		/// <summary>作業ファイルのフォルダ（空は既定の一時フォルダ）</summary>
		public static string TemporaryPath { get; set; }

		public ExcelFileType ExcelFileType { get; set; }
		/// <summary>
		/// Passed to FormatCellData for every cell value that gets formatted.
		/// </summary>
		public bool DoubleMode { get; set; }
		public string PDFTitle { get; set; }
		public string PDFAuthor { get; set; }
		public string PDFSubject { get; set; }
		public string PDFApplication { get; set; }
		public string PDFProducer { get; set; }
		public ImageType PDFImageType { get; set; }
		public string[] PDFEmbedFonts { get; set; }
		public int PDFQuality { get; set; }
		public int PDFPatternQuality { get; set; }
		public string PDFOwnerPassword { get; set; }
		public string PDFUserPassword { get; set; }
		public PDFEncryptionType PDFEncryptionType { get; set; }
		public PDFPermit PDFPermit { get; set; }
		public string[][] PDFEUDCFiles { get; set; }
		public bool PDFIsReplaceYenSign { get; set; }
		public bool PDFIsRegacyFontStyle { get; set; }
		public bool PDFApplyPrintArea { get; set; }

		/// <summary>SetViewData のファイル名が null のときに読む、開いているブック（閉じない）</summary>
		public XlsxCore XlsxCore { get; set; }

		/// <summary>シートごとの描画データ</summary>
		public ViewData[] ViewData { get; private set; }

		/// <summary>
		/// Either a book opened here from a file (ownBook true) or the caller's XlsxCore (ownBook
		/// false); Close only closes and disposes it in the first case.
		/// </summary>
		private XlsxCore book;
		private bool ownBook;
		/// <summary>
		/// The reader and writer both wrap this stream, so they share one position. Writing happens
		/// during SetViewData; later reads start from the position set by Seek and continue from
		/// where the previous read ended.
		/// </summary>
		private MemoryStream data;
		private BinaryReader reader;
		private BinaryWriter writer;
		/// <summary>
		/// Index 0..attrCount-1 matches the XF number. Entries after that are variants with changed
		/// alignment or removed inner borders. The first int of every cell record indexes this
		/// list.
		/// </summary>
		private List<CellAttrInfo> attrs;
		/// <summary>
		/// Maps a packed (xfno, alc, inner) key to the index of its variant in attrs, so an equal
		/// combination is added only once across all sheets.
		/// </summary>
		private Dictionary<int, int> attrIndex;

		/// <summary>データを読んだ</summary>
		public bool IsValid
		{
			// Becomes true only after SetViewData finds at least one sheet; Dispose sets data to
			// null again.
			get { return data != null; }
		}

		/// <summary>
		/// ブックを読み、シートごとの ViewData を作る。fileName が null なら XlsxCore のブックを読む。
		/// </summary>
		/// <returns>シート数（読めなければ 0）</returns>
		public int SetViewData(string fileName)
		{
			// Releases the previous book and stream before replacing them, so a second call starts
			// from nothing and IsValid stays false until a new stream exists.
			Dispose();
			ViewData = null;
			if (fileName != null)
			{
				byte[] bytes;
				try
				{
					// The whole file is read into memory; any exception while reading gives the 0
					// result.
					bytes = File.ReadAllBytes(fileName);
				}
				catch
				{
					return 0;
				}
				// 読むだけなので出力ファイルは作らない（CloseBook(false)）
				string folder = string.IsNullOrEmpty(TemporaryPath) ? Path.GetTempPath() : TemporaryPath;
				book = new XlsxCore(800912677);
				// Set before opening, so the Close on failure below also disposes this book.
				ownBook = true;
				if (!string.IsNullOrEmpty(TemporaryPath))
				{
					book.TemporaryPath = TemporaryPath;
				}
				// A nonzero result from OpenBookEmbed counts as failure; the bytes are opened
				// under a random file name in the chosen folder.
				if (book.OpenBookEmbed(Path.Combine(folder, Path.GetRandomFileName()), bytes) != 0)
				{
					Close();
					return 0;
				}
			}
			else
			{
				// The caller's book may be null; the check below then returns 0.
				book = XlsxCore;
				ownBook = false;
			}
			// Returns before the stream is created, so IsValid stays false. An owned book that has
			// no sheets stays open until Close or Dispose.
			if (book == null || book.SheetCount <= 0)
			{
				return 0;
			}

			data = new MemoryStream();
			reader = new BinaryReader(data);
			writer = new BinaryWriter(data);

			// 属性は XF 番号の順に並べ、横位置を値で決めたもの・結合範囲の内側の罫線を消したものは後ろに足す
			int attrCount = 0;
			int formatCount = 0;
			int fontCount = 0;
			// Only attrCount is used; the format and font counts are filled but not read here.
			book.GetAttrCount(ref attrCount, ref formatCount, ref fontCount);
			attrs = new List<CellAttrInfo>();
			attrIndex = new Dictionary<int, int>();
			// Appending in order keeps attrs[i] equal to XF number i, which WriteCell relies on
			// when it indexes attrs[xfno].
			for (int i = 0; i < attrCount; i++)
			{
				CellAttrInfo attr = new CellAttrInfo();
				book.GetAttr(i, ref attr);
				// 罫線の要素に style がない辺は -1 になるので、罫線なし（0）にする
				attr.dgLeft = Math.Max((short)0, attr.dgLeft);
				attr.dgTop = Math.Max((short)0, attr.dgTop);
				attr.dgRight = Math.Max((short)0, attr.dgRight);
				attr.dgBottom = Math.Max((short)0, attr.dgBottom);
				attr.dgDiag = Math.Max((short)0, attr.dgDiag);
				attrs.Add(attr);
			}

			// 呼び出し元のブックは、読んだ後で選択中のシートを戻す
			string selected = book.SheetName;
			// Sheets are read in index order. Selecting each sheet changes the book's current
			// sheet, which ReadSheet reads through properties such as SheetName.
			ViewData = new ViewData[book.SheetCount];
			for (int i = 0; i < ViewData.Length; i++)
			{
				book.SheetNo = i;
				ViewData[i] = ReadSheet(i);
			}
			// Matched by name. When no sheet matches (-1), the caller's book is left on the last
			// sheet read.
			int selectedNo = Array.FindIndex(ViewData, viewData => viewData.sheetName == selected);
			if (!ownBook && selectedNo >= 0)
			{
				book.SheetNo = selectedNo;
			}
			// Taken only after every sheet is read, because WriteCell keeps appending variants;
			// every ViewData shares this one array.
			CellAttrInfo[] attrInfo = attrs.ToArray();
			foreach (ViewData viewData in ViewData)
			{
				viewData.attrInfo = attrInfo;
			}
			return ViewData.Length;
		}

		/// <summary>
		/// Builds the ViewData of the sheet currently selected in book, writing its cell and
		/// text-box records into the stream.
		/// </summary>
		private ViewData ReadSheet(int sheetNo)
		{
			ViewData vd = new ViewData();
			vd.sheetNo = sheetNo;
			vd.sheetName = book.SheetName;
			vd.isVisible = book.IsVisibleSheet;

			// 標準フォントはフォント 0
			string fontName = "";
			double fontPoint = 0;
			int fontColor = 0;
			int fontStyle = 0;
			int fontULine = 0;
			book.GetFont(0, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine);
			vd.defFontName = fontName;
			vd.defFontPoint = fontPoint;
			vd.defFontStyle = fontStyle;
			vd.defFontULine = fontULine;

			// 用紙（向きは 0:横 1,2:縦）
			int paperSize = 0;
			int resolution = 0;
			// Scale and orientation go straight into vd; the resolution is read but not kept.
			book.GetPageMode2(ref paperSize, ref vd.scale, ref vd.orientation, ref resolution);
			int height = 0;
			int width = 0;
			string paperName = "";
			book.GetPaperSize(ref height, ref width, ref paperName);
			if (height <= 0 || width <= 0)
			{
				// The table is used only when GetPaperSize gives no usable size. Paper size
				// numbers 1 to 13 pick row paperSize-1; any other number (0, for example) picks
				// the same row as number 9 (index 8).
				int index = (paperSize >= 1 && paperSize <= paperSizes.GetLength(0)) ? paperSize - 1 : 8;
				width = paperSizes[index, 0];
				height = paperSizes[index, 1];
			}
			vd.paperInfo = new Size(width, height);
			vd.paperWidthOrg = width;
			vd.paperHeightOrg = height;

			short header = 0;
			short footer = 0;
			book.GetMargin(ref vd.marginOrg, ref header, ref footer);
			// The header and footer values from GetMargin are stored multiplied by 10.
			vd.headerOrg = header * 10;
			vd.footerOrg = footer * 10;
			string headerString = "";
			string footerString = "";
			book.GetHeaderFooter2(ref headerString, ref footerString);
			vd.headerString = headerString;
			vd.footerString = footerString;
			book.GetSheetMode(ref vd.order, ref vd.center);

			Rectangle[] areas = book.NameRangePos("_xlnm.Print_Area");
			vd.printAreas = areas;

			// セル。結合セルは左上のセルが結合範囲を持ち、ほかのセルは文字列を出さない。
			// 結合範囲の内側になる辺の罫線は描かない（外周の罫線は各辺のセルの罫線）
			int maxX = -1;
			int maxY = -1;
			// Starting maxX and maxY from the right and bottom corners of the merged ranges makes
			// the column and row arrays cover merged areas, even where only the top-left cell has
			// a record.
			Rectangle[] merges = book.GetMergeCellScope() ?? new Rectangle[0];
			foreach (Rectangle merge in merges)
			{
				maxX = Math.Max(maxX, merge.Width);
				maxY = Math.Max(maxY, merge.Height);
			}
			List<CellData> cells = new List<CellData>();
			int x = 0;
			int y = 0;
			int next = 0;
			// GetReadBin reads the cell at offset and returns where the next one starts; next ==
			// -1 ends the loop. The first call uses offset 0.
			for (int offset = 0; ; offset = next)
			{
				int xfno = 0;
				string stringData = "";
				int dataType = 0;
				double dblData = 0;
				int intData = 0;
				string formula = "";
				book.GetReadBin(ref x, ref y, ref xfno, ref stringData, ref dataType, ref dblData, ref intData, ref formula, offset, ref next);
				if (next == -1)
				{
					break;
				}
				CellData cd = new CellData();
				// A single cell has both corners on the same cell; a merge replaces this with the
				// whole range below.
				cd.start = new Rectangle(x, y, x, y);
				int inner = 0;
				foreach (Rectangle merge in merges)
				{
					// Each cell scans every merged range, so the cost grows with cells × merges;
					// the first range that contains the cell wins.
					if (x >= merge.X && x <= merge.Width && y >= merge.Y && y <= merge.Height)
					{
						// 1:左 2:上 4:右 8:下 の辺が結合範囲の内側
						inner = (x > merge.X ? 1 : 0) | (y > merge.Y ? 2 : 0) | (x < merge.Width ? 4 : 0) | (y < merge.Height ? 8 : 0);
						if (x == merge.X && y == merge.Y)
						{
							cd.start = merge;
						}
						else
						{
							// Data type 0 makes WriteCell skip formatting, so cells covered by a
							// merge write no text, yet they still get the border variant.
							dataType = 0;
						}
						break;
					}
				}
				// For data type 3 the integer value is passed; every other type passes the double.
				cd.pos = WriteCell(xfno, dataType, stringData, dataType == 3 ? intData : dblData, inner);
				cells.Add(cd);
				maxX = Math.Max(maxX, x);
				maxY = Math.Max(maxY, y);
			}
			vd.cellData = cells.ToArray();
			vd.dataCount = vd.cellData.Length;

			// 図形
			int shapeCount = 0;
			int shapePos = 0;
			book.GetShapeCount(ref shapeCount, ref shapePos);
			for (int i = 0; i < shapeCount; i++)
			{
				// Both corners of a drawn shape widen the used range, so columns and rows under a
				// shape get sizes.
				ShapeInfo si = ReadShape(i, vd);
				if (si != null)
				{
					vd.shapeInfo.Add(si);
					maxX = Math.Max(maxX, Math.Max(si.rect.X, si.rect.Width));
					maxY = Math.Max(maxY, Math.Max(si.rect.Y, si.rect.Height));
				}
			}
			vd.shapeCount = vd.shapeInfo.Count;

			// 列幅・行高は使っているセル・図形の範囲まで
			vd.widthOrg = new int[maxX + 1];
			vd.heightOrg = new int[maxY + 1];
			book.GetColWidthEx(ref vd.widthOrg, vd.widthOrg.Length);
			book.GetRowHeightEx(vd.heightOrg, vd.heightOrg.Length);

			// 改ページは次のページの先頭の位置。最後に列数・行数を置く（View は最後の要素を探さない）
			int vCount = 0;
			int hCount = 0;
			book.GetBreakCount(ref vCount, ref hCount);
			int[] breaks = new int[vCount];
			book.GetVBreak(breaks, vCount);
			vd.breakV.AddRange(breaks);
			// Example: three vertical breaks on a sheet using 10 columns give breakV = the three
			// break positions followed by 10.
			vd.breakV.Add(vd.widthOrg.Length);
			breaks = new int[hCount];
			book.GetHBreak(breaks, hCount);
			vd.breakH.AddRange(breaks);
			vd.breakH.Add(vd.heightOrg.Length);
			return vd;
		}

		/// <summary>
		/// セルの表示文字列を書き、その位置を返す（属性番号、区間数、文字列の区間情報）
		/// </summary>
		private long WriteCell(int xfno, int dataType, string stringData, double value, int inner)
		{
			CellAttrInfo attr = attrs[xfno];
			string text = "";
			int color = -1;
			if (dataType != 0)
			{
				bool isDateTime = false;
				text = book.FormatCellData(dataType, stringData, value, book.GetFormat(attr.ifmt), attr.ifmt, DoubleMode, ref color, ref isDateTime);
			}

			// 標準の横位置は、数値・日付が右、文字列が左
			short alc = attr.alc == 0 && text.Length != 0 ? (short)(dataType == 1 ? 1 : 3) : attr.alc;
			// The XF entry is kept unless the alignment was filled in or the cell lies inside a
			// merge. A general alignment (0) with text becomes 1 for data type 1 and 3 for any
			// other type; empty text keeps 0.
			int index = xfno;
			if (alc != attr.alc || inner != 0)
			{
				// Alignment and inner bits each take 4 bits. Example: xfno 5, alc 3, inner 12
				// gives (5*16+3)*16+12 = 1340.
				int key = (xfno * 16 + alc) * 16 + inner;
				if (!attrIndex.TryGetValue(key, out index))
				{
					attr.alc = alc;
					attr.dgLeft = (inner & 1) != 0 ? (short)0 : attr.dgLeft;
					attr.dgTop = (inner & 2) != 0 ? (short)0 : attr.dgTop;
					attr.dgRight = (inner & 4) != 0 ? (short)0 : attr.dgRight;
					attr.dgBottom = (inner & 8) != 0 ? (short)0 : attr.dgBottom;
					// A new variant goes after all XF entries and any earlier variants; only the
					// inner sides lose their border.
					index = attrs.Count;
					attrs.Add(attr);
					attrIndex[key] = index;
				}
			}
			// Cell record layout: the attribute index as int, the run count (0 or 1) as int, then
			// the run as written by WriteTextInfo.
			long pos = data.Position;
			writer.Write(index);
			writer.Write(text.Length == 0 ? 0 : 1);
			if (text.Length != 0)
			{
				// Empty name and zero point make the run take the cell font's own name and size.
				TextInfo ti = NewTextInfo(attr.ifnt, "", 0);
				ti.text = text;
				if (color >= 0)
				{
					// 表示形式の色（[Red] など、パレット番号）
					ti.fontColor = color;
					// The palette entry becomes the run's RGB, which Draw prefers over fontColor
					// whenever its alpha is nonzero.
					ti.textColor = ColorFromRef((int)Tools.GetDefaultPaletteRGB(color));
				}
				WriteTextInfo(new List<TextInfo> { ti });
			}
			return pos;
		}

		/// <summary>
		/// フォントの区間情報（fontName が空、fontPoint が 0 ならフォント fontNo のもの）
		/// </summary>
		private TextInfo NewTextInfo(int fontNo, string fontName, double fontPoint)
		{
			string name = "";
			double point = 0;
			int color = 0;
			int style = 0;
			int uline = 0;
			// Reads the font's own values; only the ones the caller leaves empty or zero are taken
			// from here.
			book.GetFont(fontNo, ref name, ref point, ref color, ref style, ref uline);
			TextInfo ti = new TextInfo();
			ti.fontName = string.IsNullOrEmpty(fontName) ? name : fontName;
			ti.fontPoint = fontPoint > 0 ? fontPoint : point;
			ti.fontStyle = (byte)style;
			// 下線（1,3:一重 2,4:二重、3,4 は会計）
			ti.fontULine = (byte)(uline == 0 ? 0 : (uline % 2 == 1 ? 1 : 2));
			// fontColor is fixed at 8 here. The actual colour travels in textColor, whose alpha is
			// 255 from ColorFromRef, so Draw uses textColor.
			ti.fontColor = 8;
			ti.textColor = ColorFromRef(color);
			return ti;
		}

		/// <summary>
		/// Returns the ShapeInfo of shape pos on the current sheet, or null when it is skipped. A
		/// text box also writes its runs to the stream.
		/// </summary>
		private ShapeInfo ReadShape(int pos, ViewData vd)
		{
			SHAPEDATA sd = new SHAPEDATA();
			SHAPEPOSITION sp = new SHAPEPOSITION();
			book.GetShapeData(pos, ref sd, ref sp);
			// 印刷しない図形、グラフ・グループは描かない
			if (!sd.fPrintsWithSheet || sd.drawType < 1 || sd.drawType > 3)
			{
				return null;
			}

			ShapeInfo si = new ShapeInfo();
			// Corners are kept the same way as CellData.start: the start cell in X,Y and the end
			// cell in Width,Height.
			si.rect = new Rectangle(sp.sx, sp.sy, sp.ex, sp.ey);
			si.rectRelative = new Rectangle(sp.sxh, sp.syv, sp.exh, sp.eyv);
			si.shapeType = sd.shapeType;
			si.drawType = sd.drawType;
			si.angle = sd.angle;
			si.flipH = sd.flipH;
			si.flipV = sd.flipV;
			si.yellowPoint1 = sd.yellowPoint1;
			si.yellowPoint2 = sd.yellowPoint2;
			if (sd.isImage && sd.image != null)
			{
				si.image = sd.image;
				// Records whether the image bytes are a metafile or a bitmap.
				si.imageType = sd.bMetafile ? typeof(Metafile) : typeof(Bitmap);
			}

			// 線（矢印の大きさは XlsxCore の 幅+長さ*3（終点は 幅*3+長さ）を 長さ<<6|幅<<4 にする）
			si.shapeLine.width = sd.lineWidth;
			// 線の種類（ST_CompoundLine の番号-1）は cmpd がないと -1 になるので一重線（0）にする
			si.shapeLine.style = sd.lineColor == -1 ? -1 : 1 | (Math.Max(0, sd.lineStyle) << 4) | (sd.lineDash << 8);
			// The packed style above sets bit 0 (draw), the compound type at bits 4-7 and the dash
			// at bits 8 and up. lineColor -1 gives style -1 and Color.Empty.
			si.shapeLine.foreColor = sd.lineColor == -1 ? Color.Empty : ColorFromRef(sd.lineColor);
			si.shapeLine.arrowStyleS = (byte)sd.arrowStyleS;
			// Example for the start: arrowSizeS 5 gives (5/3)<<6 | (5%3)<<4 = 0x40 | 0x20 = 0x60.
			si.shapeLine.arrowSizeS = (byte)((sd.arrowSizeS / 3) << 6 | (sd.arrowSizeS % 3) << 4);
			si.shapeLine.arrowStyleE = (byte)sd.arrowStyleE;
			// The end uses the opposite split: arrowSizeE 5 gives (5%3)<<6 | (5/3)<<4 = 0x80 |
			// 0x10 = 0x90.
			si.shapeLine.arrowSizeE = (byte)((sd.arrowSizeE % 3) << 6 | (sd.arrowSizeE / 3) << 4);

			// Style -1 marks no fill. A half-transparent fill gets alpha 128 on its colour.
			si.shapeFill.style = sd.isNoFill ? -1 : 0;
			si.shapeFill.foreColor = Color.FromArgb(sd.isHalfCls ? 128 : 255, ColorFromRef(sd.fillColor));

			// A pos of -1 means the shape has no text record; it is set only when the text-box
			// info could be read.
			si.shapeText.pos = -1;
			TEXTBOXINFO tbi = new TEXTBOXINFO();
			if (sd.isTextBox && book.GetTextBoxInfo(pos, ref tbi))
			{
				si.shapeText.pos = data.Position;
				// ST_TextAlignType（0:なし 1:ctr 2:dist 3:just 4:justLow 5:l 6:r 7:thaiDist）と
				// ST_TextAnchoringType（0:なし 1:t 2:ctr 3:b 4:just 5:dist）をセルの横位置・縦位置に
				si.shapeText.alcH = new short[] { 1, 2, 7, 5, 5, 1, 3, 7 }[Math.Max(0, Math.Min(7, (int)tbi.alcH))];
				si.shapeText.alcV = new short[] { 0, 0, 1, 2, 3, 4 }[Math.Max(0, Math.Min(5, (int)tbi.alcV))];
				// ST_TextVerticalType（4:vert は右回転、5:vert270 は左回転、1,3,6,7 は縦書き）
				si.shapeText.alcO97 = new short[] { 0, 255, 0, 255, 180, 90, 255, 255 }[Math.Max(0, Math.Min(7, (int)tbi.rot))];
				si.shapeText.margin = sd.textMargin;

				List<TextInfo> runs = new List<TextInfo>();
				// tbi.row counts paragraphs and tbi.col[row] counts the runs in each one; every
				// paragraph after the first adds a newline to the last run so far.
				for (int row = 0; row < tbi.row; row++)
				{
					if (row > 0)
					{
						// 段落の区切りは改行
						if (runs.Count == 0)
						{
							// An empty first paragraph has no run to carry its newline, so a run
							// in the sheet's default font is added.
							runs.Add(NewTextInfo(0, vd.defFontName, vd.defFontPoint));
							runs[0].text = "";
						}
						runs[runs.Count - 1].text += "\n";
					}
					for (int col = 0; col < tbi.col[row]; col++)
					{
						TEXTBOXDATA td = new TEXTBOXDATA();
						book.GetTextBoxData(pos, row, col, ref td);
						// Starts from font 0 with the run's own name and size, then takes the
						// run's style, underline and colour.
						TextInfo ti = NewTextInfo(0, td.fontName, td.fontPoint);
						ti.text = td.text;
						ti.fontStyle = (byte)td.fontStyle;
						ti.fontULine = (byte)td.fontULine;
						ti.textColor = ColorFromRef(td.fontColor);
						runs.Add(ti);
					}
				}
				// A text-box record has no leading attribute index: readers Seek to shapeText.pos
				// and call GetTextInfoCount first.
				WriteTextInfo(runs);
			}
			return si;
		}

		private void WriteTextInfo(List<TextInfo> textInfo)
		{
			// The field order must match ReadTextInfo exactly. Null strings become empty, and an
			// empty colour is kept as a flag beside its ARGB value.
			writer.Write(textInfo.Count);
			foreach (TextInfo ti in textInfo)
			{
				writer.Write(ti.text ?? "");
				writer.Write(ti.fontName ?? "");
				writer.Write(ti.fontPoint);
				writer.Write(ti.fontStyle);
				writer.Write(ti.fontULine);
				writer.Write(ti.fontColor);
				writer.Write(ti.textColor.IsEmpty);
				writer.Write(ti.textColor.ToArgb());
			}
		}

		/// <summary>COLORREF（0x00BBGGRR）を Color に</summary>
		private static Color ColorFromRef(int colorRef)
		{
			// Example: 0x0000FF gives red 255, green 0, blue 0; the byte above blue is ignored.
			return Color.FromArgb(colorRef & 0xFF, (colorRef >> 8) & 0xFF, (colorRef >> 16) & 0xFF);
		}

		public long Seek(long offset, SeekOrigin origin)
		{
			// The offset is normally a CellData.pos or shapeText.pos taken from ViewData.
			return data.Seek(offset, origin);
		}

		public void Read(ref int value)
		{
			// For a cell record this reads the attribute index; GetTextInfoCount comes next.
			value = reader.ReadInt32();
		}

		/// <summary>文字列の区間の数を読む（続けて ReadTextInfo で区間を読む）</summary>
		public int GetTextInfoCount()
		{
			return reader.ReadInt32();
		}

		/// <summary>
		/// Fills the objects already in the array, which must hold one non-null TextInfo per run,
		/// sized from GetTextInfoCount.
		/// </summary>
		public void ReadTextInfo(TextInfo[] textInfo)
		{
			foreach (TextInfo ti in textInfo)
			{
				ti.text = reader.ReadString();
				ti.fontName = reader.ReadString();
				ti.fontPoint = reader.ReadDouble();
				ti.fontStyle = reader.ReadByte();
				ti.fontULine = reader.ReadByte();
				ti.fontColor = reader.ReadInt32();
				bool isEmpty = reader.ReadBoolean();
				int argb = reader.ReadInt32();
				ti.textColor = isEmpty ? Color.Empty : Color.FromArgb(argb);
			}
		}

		/// <summary>
		/// 読むために開いたブックを閉じる（読んだデータは残す）
		/// </summary>
		public void Close()
		{
			// A caller's book is left open; only the reference held here is dropped.
			if (book != null && ownBook)
			{
				book.CloseBook(false);
				book.Dispose();
			}
			book = null;
		}

		public void Dispose()
		{
			// The stream goes only after the book; once it is gone IsValid is false and Seek and
			// Read cannot be used.
			Close();
			if (data != null)
			{
				data.Dispose();
				data = null;
			}
		}
	}
}

/*
 * Lays out spreadsheet sheets as printed pages and draws them to the screen, a printer or a PDF
 * document through one shared Draw instance. MakeItem converts a sheet's stored column widths, row
 * heights, margins, print areas and manual breaks into pixel sizes at the current dpi, and into a
 * list of page rectangles. The paint, print and PDF paths then pick one of those pages by nowPage
 * and draw its header and footer, cell fills, borders, text, shapes and canvas images. CalcRect
 * and CalcRect2 turn each cell on that page into pixel edges in cd.end, and MetaDraw records a
 * hidden drawing into an in-memory metafile to measure the content for centring. The reCalc flag
 * gates that recalculation and is set back to true after printing, after each PDF page and at the
 * end of a PDF save; zoom, nowPage and windowOrg are saved before a PDF export and restored after
 * it.
 */
#region Import directives
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.IO;
using System.Runtime.InteropServices;
using JalvoRia.ExcelCreator;
using JalvoRia.PDF;
using JalvoRia.PDF.Objects;
using ImageType = JalvoRia.PDF.Objects.ImageObject.ImageType;
#endregion

namespace JalvoRia.ExcelCreator.Xlsx
{
  /// <summary>
  /// 描画クラス
  /// </summary>
  public class View
  {
    /// <summary>DC取得</summary>
    [DllImport("User32.dll")]
    static private extern IntPtr GetDC(IntPtr hWnd);

    /// <summary>DCリリース</summary>
    [DllImport("User32.dll")]
    static private extern IntPtr ReleaseDC(IntPtr hWnd, IntPtr hDC);

    /// <summary>メタファイル作成</summary>
    [DllImport("gdi32.dll")]
    static private extern IntPtr CreateEnhMetaFile( IntPtr hdc, string fileName, IntPtr rc, string description);

    /// <summary>メタファイルクローズ</summary>
    [DllImport("gdi32.dll")]
    static private extern IntPtr CloseEnhMetaFile(IntPtr hdc);

    /// <summary>メタファイル削除DLL</summary>
    [DllImport("gdi32.dll")]
    static private extern bool DeleteEnhMetaFile(IntPtr metafile);

    /// <summary>
    /// Selects a GDI object into a device context and returns the object it replaced; MeasureText
    /// and GetTextMetrics use that returned handle to put the previous font back.
    /// </summary>
    [DllImport("Gdi32.dll", CharSet=CharSet.Auto)]
    static private extern IntPtr SelectObject(IntPtr hdc, IntPtr hgdiobj);

    /// <summary>
    /// Fills a TEXTMETRIC for the font currently selected into the device context, which is why the
    /// static GetTextMetrics wrapper selects the font first.
    /// </summary>
    [DllImport("Gdi32.dll", CharSet=CharSet.Auto)]
    static private extern bool GetTextMetrics(IntPtr hdc, out TEXTMETRIC lptm); 

    /// <summary>
    /// Frees a GDI object handle; here it receives the HFONT values created by Font.ToHfont.
    /// </summary>
    [DllImport("Gdi32.dll", CharSet=CharSet.Auto)]
    static private extern bool DeleteObject(IntPtr hdc);

		/// <summary>
		/// This is the Unicode entry point, so cbString is a count of UTF-16 characters and
		/// MeasureText passes text.Length; the size comes back in the context's logical units.
		/// </summary>
		[DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
		static private extern bool GetTextExtentPoint32(IntPtr hdc, string lpString, int cbString, out Size lpSize);
		/// <summary>
		/// PDFのページを保存するときのイベント用delegate
		/// </summary>
		public delegate void PDFPageSavedEventHandler( object sender, PDFPageSavedEventArgs e );

		/// <summary>PDFのページを保存すると呼ばれるイベント</summary>
		public event PDFPageSavedEventHandler PDFPageSaved;

		/// <summary>ドキュメント</summary>
		Document			document;
		/// <summary>現在のページ</summary>
		int					nowPage;
		/// <summary>現在の描画ページ</summary>
		int					currentPage;
		/// <summary>全ページ</summary>
		int					allPage;
		/// <summary>セーブ時ページ</summary>
		int					savePage;
		/// <summary>セーブ時の現在の描画ページ</summary>
		int					saveCurrentPage;

		/// <summary>描画クラス</summary>
		Draw				draw = new Draw();
		/// <summary>ズーム</summary>
		int					zoom = 100;
		/// <summary>
		/// Holds the zoom that SavePage saves before it forces zoom to 100; SavePDF and SavePDF2
		/// copy it back into zoom when they finish.
		/// </summary>
		int					saveZoom = 100;
		/// <summary>
		/// Only its width and height are read, as the size of rcPaint in OnPaint; its X and Y are
		/// not used here.
		/// </summary>
		Rectangle			viewBounds = new Rectangle( 0, 0, 32767, 32767 );

		/// <summary>
		/// Extra origin set through Offset; OnPaint adds it to the scroll position to form
		/// windowOrg.
		/// </summary>
		Point					drawOffset = new Point( 0, 0);
		/// <summary>描画開始位置</summary>
		Point					windowOrg = new Point( 0, 0);
		/// <summary>
		/// Copy of windowOrg taken at the start of a PDF save and written back at its end, so a
		/// save does not move the on-screen origin.
		/// </summary>
		Point					saveWindowOrg = new Point( 0, 0);

		/// <summary>印刷中エリア</summary>
		Rectangle         invalidArea;
		/// <summary>印刷中フラグ</summary>
		bool              isPrinting;
		/// <summary>再計算</summary>
		bool              reCalc = true;
		/// <summary>
		/// Device resolution behind every unit conversion in this class: stored sizes times dpi /
		/// 254 treat them as 1/254-inch units, and point values times dpi / 72 give pixels. SetDpi
		/// replaces both values.
		/// </summary>
		int               dpiX = 960;
		int               dpiY = 960;
    /// <summary>エラー番号</summary>
    ErrorNo           errorNo;
    /// <summary>メタファイル</summary>
    Henhmetafile		  metafile;

    /// <summary>イメージタイプ</summary>
    ImageType         imageType;

		/// <summary>
		/// Ratio of the measured text height plus a padding term to the default row height in
		/// pixels. MakeItem sets it when the default font changes, and it scales row heights and
		/// the vertical offsets of Excel 2007 shapes.
		/// </summary>
		double						heightRatio  = 1.0;

    /// <summary>
    /// Name and size of the default font last measured by MakeItem. When they differ from the
    /// sheet's font, MakeItem measures again; SetDpi clears them to force a new measurement.
    /// </summary>
    string            defFontName;
    double            defFontPoint;
    /// <summary>
    /// Pixel width and height of the digit 9 in the default font at dpiY, filled by GetCharSize;
    /// the width drives the column widths in MakeItem.
    /// </summary>
    int               charWidth;
    int               charHeight;

		/// <summary>標準行高</summary>
    double						defaultRowHeight = 13.5;

    /// <summary>フォント倍率</summary>
    double            fontRatio = 1.0;

    /// <summary>
    /// When true, MakeItem never splits pages because of size; it shrinks the column widths and row
    /// heights inside each band to fit the printable area instead.
    /// </summary>
    bool              overFit;

		/// <summary>
		/// Hides fills and patterns. With 2 or 3 they are hidden on screen in OnPaint, with 1 or 3
		/// they are hidden when printing in OnPrint, and PDF output always draws them.
		/// </summary>
		int							showReportFrame = 0;

		/// <summary>キャンバス画像クラスリスト</summary>
		List<CanvasImage>
											canvasImages;

		public View()
		{
		}

		/// <summary>PDFのページ保存イベントを発生させる</summary>
		protected virtual void OnPDFPageSaved( PDFPageSavedEventArgs e )
		{
			if (PDFPageSaved != null)
			{
				PDFPageSaved( this, e );
			}
		}

		/// <summary>ドキュメント</summary>
		public Document Document 
		{ 
			// Passes the same document and its Excel file type on to draw. MakeItem and the save
			// methods read document without a null check, so this must be set before they run.
			set 
			{ 
				document = value;
				draw.Document = value;
				draw.ExcelFileType = document.ExcelFileType;
			} 
		}


		/// <summary>表示幅</summary>
		public Rectangle ViewBounds 
		{ 
			set { viewBounds = value; } 
		}

    /// <summary>
    /// Index of the page in the sheet's pageRect list to draw; the drawing methods clamp it to the
    /// last page and to zero.
    /// </summary>
    public int ViewPage 
    { 
      set { nowPage = value; } 
    }
    public bool OverFit 
    { 
      set { overFit = value; } 
    }

		public int ShowReportFrame
		{
			get { return showReportFrame; }
			set { showReportFrame = value; }
		}
    /// <summary>
    /// Takes a view zoom and a sheet scale as percents. With zoom 150 and scale 80, draw.Zoom
    /// becomes 150 * 80 / 100 = 120 and draw.PageZoom becomes 96 * 80 / 100 = 76.8; only the view
    /// zoom is kept in zoom, which later scales the cell rectangles.
    /// </summary>
    public void SetZoom( int viewZoom, int viewScale )
    {
      zoom = viewZoom;
			draw.PageZoom = 96d * viewScale / 100d;
      draw.Zoom = zoom * viewScale / 100;
    }

    /// <summary>印刷中エリア</summary>
    public Rectangle InvalidArea
    {
      set { invalidArea = value; }
    }

    /// <summary>再計算</summary>
    public bool ReCalc
    {
      set { reCalc = value; }
    }

    public Point Offset
    {
      set { drawOffset = value; }
    }

    public ViewGraphics ViewGraphics
    {
      set { draw.ViewGraphics = value; }
    }

    /// <summary>
    /// Reads the character width from draw, not from the charWidth field that MakeItem measures.
    /// </summary>
    public int CharWidth
    {
			get { return draw.CharWidth; }
    }

		/// <summary>
		/// キャンバス画像クラスリストを設定する
		/// </summary>
		public List<CanvasImage> CanvasImages
		{
			// The list held before is emptied in place before it is replaced, so a caller still
			// holding that list sees it cleared.
			set
			{
				if (canvasImages != null)
				{
					canvasImages.Clear();
				}
				canvasImages = value;
			}
		}
	
    /// <summary>画面解像度</summary>
    public void SetDpi( int x, int y)
    {
      // Clearing the cached font name, size and character metrics makes the next MakeItem measure
      // the default font again at the new resolution.
      draw.SetDpi( x, y);
      dpiX = x;
      dpiY = y;

      charWidth = 0;
      defFontName = "";
      defFontPoint = 0;
      charHeight = 0;
    }

	  public void SetDefaultFont( string fontName, double fontPoint, int fontStyle, int underLine, int width)
    {
      // Forwards the default font to draw; MakeItem calls this with the character width it has
      // just measured.
      draw.SetDefaultFont( fontName, fontPoint, fontStyle, underLine, width);
    }


		/// <summary>描画</summary>
		public void OnPaint( ViewGraphics g, ViewData viewData, int cx, int cy, int current, int all)
		{
			// The fields keep the page numbers of the last paint, which a PDF save records and
			// restores. Headers and footers here take current and all straight from the arguments.
			currentPage = current;
			allPage = all;

			// windowOrg is the scroll position plus drawOffset. draw.Offset is set to it for this
			// paint, and the old offset is kept locally so it can be put back at the end.
			windowOrg.X = drawOffset.X + cx;
			windowOrg.Y = drawOffset.Y + cy;

      Point offset = draw.Offset;
      draw.Offset = new Point( windowOrg.X, windowOrg.Y );

      g.Graphics.PageUnit = GraphicsUnit.Pixel;

			// From here on, draw renders into this paint's graphics.
			draw.ViewGraphics = g;

      // rcPaint covers the visible window: its corner is the negated origin and its size comes
      // from viewBounds. The header, footer and cell drawing steps test their rectangles against
      // it.
      Rectangle rcPaint = new Rectangle(
        -(drawOffset.X + cx),
        -(drawOffset.Y + cy),
        viewBounds.Width,
        viewBounds.Height);

			// ヘッダ／フッタ
			DrawHeaderFooter(viewData, rcPaint, current, all);

			// The clip starts as edges. Left and top are the scaled left and top margins, right
			// and bottom are the scaled paper size minus the right and bottom margins, and each
			// side is pushed out by a scaled border of 16 through Tools.Round5.
			Rectangle rect = new Rectangle(
				Tools.Round5((double)(viewData.marginArea.X * zoom), 100d) - Tools.Round5((double)(16 * zoom), 100d), 
				Tools.Round5((double)(viewData.marginArea.Y * zoom), 100d) - Tools.Round5((double)(16 * zoom), 100d), 
				Tools.Round5((double)((viewData.paperWidth - viewData.marginArea.Width) * zoom), 100d) + Tools.Round5((double)(16 * zoom), 100d), 
				Tools.Round5((double)((viewData.paperHeight - viewData.marginArea.Height) * zoom), 100d) + Tools.Round5((double)(16 * zoom), 100d));
			// Turns the right and bottom edges into a width and height, as Rectangle and Region
			// expect.
			rect.Width = rect.Width - rect.X;
			rect.Height = rect.Height - rect.Y;

			Region region = new Region( rect);
			g.Graphics.SetClip( region, System.Drawing.Drawing2D.CombineMode.Replace);

			// 描画
			OnDraw(g, viewData, rcPaint, showReportFrame != 2 && showReportFrame != 3);

			g.Graphics.ResetClip();

      // Putting back the draw offset saved at the start keeps later printing and PDF output from
      // being shifted by the screen scroll.
      draw.Offset = offset;
		}


		/// <summary>印刷</summary>
		public void OnPrint( ViewGraphics g, ViewData viewData, int current, int all)
		{
			currentPage = current;
			allPage = all;

      // isPrinting makes CalcRect shift the cells by the non-printable area, and makes the header
      // and footer use unzoomed, shifted rectangles.
      isPrinting = true;
			// This CalcRect runs before the header and footer so the cell edges are ready. It
			// clears reCalc, so the CalcRect call inside OnDraw does nothing, and DrawShape, which
			// stops while printing with reCalc set, can draw.
			CalcRect(viewData, true);

			// Printing draws the whole page, so the paint rectangle is a 32767-pixel square from
			// the origin.
			Rectangle rcPaint =
				new Rectangle(0, 0, 32767, 32767);

			// ヘッダ／フッタ
			DrawHeaderFooter(viewData, rcPaint, current, all);

			// Number of pixels in one millimetre at the device resolution, before Tools.Round5; at
			// 960 dpi the raw value is 1 / (25.4 / 960) ≈ 37.8. It widens the clip on the right
			// and bottom.
			int x5 = Tools.Round5(1d / (25.4 / dpiX), 1d);
			int y5 = Tools.Round5(1d / (25.4 / dpiY), 1d);

			// The clip is in device coordinates. Its corner is the left and top margin less the
			// non-printable offset, and its size is the printable width and height plus the
			// millimetre allowance.
			Rectangle invalidAreaM = new Rectangle(
				viewData.marginArea.X - invalidArea.X,
				viewData.marginArea.Y - invalidArea.Y,
				viewData.paperWidth - viewData.marginArea.X - viewData.marginArea.Width + x5,
				viewData.paperHeight - viewData.marginArea.Y - viewData.marginArea.Height + y5);

			Region region = new Region(invalidAreaM);
			g.Graphics.SetClip( region, System.Drawing.Drawing2D.CombineMode.Replace);

			// 描画
			OnDraw(g, viewData, rcPaint, showReportFrame != 1 && showReportFrame != 3);

			g.Graphics.ResetClip();
      // Resetting reCalc makes the next paint compute the cell positions again, because the
      // printing pass placed them with the non-printable shift.
      isPrinting = false;
      reCalc = true;

		}

    public void CalcDraw(
      ViewData viewData
    )
    {
      // Runs only the hidden metafile pass, which measures the sheet and fills viewData.offset for
      // centring, and leaves reCalc true.
      MetaDraw(viewData);
    }

		/// <summary>PDFへ保存</summary>
		public ErrorNo SavePDF( Stream stream, int fileCount )
		{
			ErrorNo result = ErrorNo.SUCCESSFUL;

			// Screen state is saved here because SavePage moves nowPage and zoom for each page. It
			// is restored before returning, whether the save finished or was stopped.
			savePage = nowPage;
			saveCurrentPage = currentPage;
			saveWindowOrg = windowOrg;

			// フォントを作成するためにGraphicsを取得
			Hdc hdc = new Hdc( "");
			Graphics g = Graphics.FromHdc(hdc.HDC);

			// ドキュメントを作成
			JalvoRia.PDF.Document pdfDocument = new JalvoRia.PDF.Document();

			// ベースファイルを作成
			PDF.Writer pdfWriter = new PDF.Writer( pdfDocument, stream);

			// 暗号化
			if (!string.IsNullOrEmpty(document.PDFOwnerPassword) 
					|| !string.IsNullOrEmpty(document.PDFUserPassword))
			{
				// MakeKey runs only after both passwords, the encryption type and the permissions
				// are assigned. The output version is raised to 1.4 only when encrypting.
				pdfDocument.Encrypt = new EncryptObject();
				pdfDocument.Encrypt.OwnerPassword = document.PDFOwnerPassword;
				pdfDocument.Encrypt.UserPassword = document.PDFUserPassword;
				pdfDocument.Encrypt.PDFEncryptionType = document.PDFEncryptionType;
				pdfDocument.Encrypt.PDFPermit = document.PDFPermit;
				pdfDocument.Encrypt.MakeKey();
				pdfDocument.Version = "1.4";
			}
			// 書誌情報を設定
			pdfDocument.Info.Title			= document.PDFTitle;
			pdfDocument.Info.Author			= document.PDFAuthor;
			pdfDocument.Info.Subject		= document.PDFSubject;
			pdfDocument.Info.Creator		= document.PDFApplication;
			pdfDocument.Info.Producer		= document.PDFProducer;

			// 埋め込みフォント
			if (document.PDFEmbedFonts != null 
					&& document.PDFEmbedFonts.Length > 0)
			{
				pdfDocument.Resources.EmbedFonts = document.PDFEmbedFonts;
			}

			// Unlike the embedded fonts, the EUDC file list is copied without a null or empty
			// check.
			pdfDocument.EUDCFiles = document.PDFEUDCFiles;

			// ページ数を計算
      int i = 0;
			int max = 0;
      // max counts only visible sheets that have cells or shapes, the same sheets for which
      // SavePage creates pages, so now and max in the progress event agree. For example, two such
      // sheets with 3 and 2 pages give max 5.
      for (i = 0; i < fileCount; i++)
			{
				ViewData viewData = document.ViewData[i];
        if (viewData.dataCount != 0 || viewData.shapeCount != 0)
        {
          if (viewData.isVisible)
          {
            max += viewData.pageRectCount;
          }
        }
			}

			// 全ページを出力
			int now = 1;
			bool stop = false;

      // Each call continues the running page number. With 3 pages on sheet 0 and 2 on sheet 1, the
      // first call returns 4, and the second writes pages 4 and 5 and returns 6.
      for (i = 0; i < fileCount; i++)
			{
				now = SavePage( g, pdfDocument, i, now, max, pdfWriter, ref stop);
				if (stop)
				{
					break;
				}
			}

			// When no page was written and the save was not stopped, one empty page sized from the
			// first sheet is added.
			if (!stop && pdfDocument.Pages.Count == 0)
			{
				SaveBlankPage( pdfDocument, pdfWriter);
			}

			// ベースファイルを閉じる
			try
			{
				// Any exception from closing the writer becomes PDFCLOSE; a stop request then
				// overrides the result with SAVE_STOP.
				pdfWriter.Close();
			}
			catch
			{
				result = ErrorNo.PDFCLOSE;
			}

			if (stop)
			{
				result = ErrorNo.SAVE_STOP;
			}

			nowPage = savePage;
			currentPage = saveCurrentPage;
			// zoom comes back from saveZoom, which SavePage wrote before it forced zoom to 100.
			zoom = saveZoom;
      isPrinting = false;
      reCalc = true;
			windowOrg = saveWindowOrg;

			// The Graphics is disposed before the device context it was made from is released.
			g.Dispose();
			hdc.Release();
			pdfDocument.Dispose();

			return result;
		}

		/// <summary>PDFへ保存</summary>
		public ErrorNo SavePDF2( Stream stream, int fileCount, int page )
		{
			// Writes the pages of the single sheet at index page. The state save, encryption,
			// document info, embedded fonts, close and restore steps match SavePDF, but no EUDC
			// files are set and no blank page is added.
			ErrorNo result = ErrorNo.SUCCESSFUL;

			savePage = nowPage;
			saveCurrentPage = currentPage;
			saveWindowOrg = windowOrg;

			// フォントを作成するためにGraphicsを取得
			Hdc hdc = new Hdc( "");
			Graphics g = Graphics.FromHdc(hdc.HDC);

			// ドキュメントを作成
			JalvoRia.PDF.Document pdfDocument = new JalvoRia.PDF.Document();

			// ベースファイルを作成
			PDF.Writer pdfWriter = new PDF.Writer( pdfDocument, stream);

			// 暗号化
			if (!string.IsNullOrEmpty(document.PDFOwnerPassword) 
					|| !string.IsNullOrEmpty(document.PDFUserPassword))
			{
				pdfDocument.Encrypt = new EncryptObject();
				pdfDocument.Encrypt.OwnerPassword = document.PDFOwnerPassword;
				pdfDocument.Encrypt.UserPassword = document.PDFUserPassword;
				pdfDocument.Encrypt.PDFEncryptionType = document.PDFEncryptionType;
				pdfDocument.Encrypt.PDFPermit = document.PDFPermit;
				pdfDocument.Encrypt.MakeKey();
				pdfDocument.Version = "1.4";
			}
			// 書誌情報を設定
			pdfDocument.Info.Title		  = document.PDFTitle;
			pdfDocument.Info.Author			= document.PDFAuthor;
			pdfDocument.Info.Subject		= document.PDFSubject;
			pdfDocument.Info.Creator		= document.PDFApplication;
			pdfDocument.Info.Producer		= document.PDFProducer;

			// 埋め込みフォント
			if (document.PDFEmbedFonts != null 
				&& document.PDFEmbedFonts.Length > 0)
			{
				pdfDocument.Resources.EmbedFonts = document.PDFEmbedFonts;
			}

			// ページ数を計算
      int i;
			int max = 0;
			for (i = 0; i < Math.Min(fileCount, 1); i++)
			{
				// Both loops read document.ViewData[page] and run at most once, so max is that
				// one sheet's page count.
				ViewData viewData = document.ViewData[page];
				// The i == 0 test holds on the only pass, so max takes the sheet's pageRectCount
				// whatever its data, shape and visibility values.
				if (i == 0 || viewData.dataCount != 0 || viewData.shapeCount != 0 || viewData.isVisible)
				{
					max += viewData.pageRectCount;
				}
			}

			// 全ページを出力
			int now = 1;
			bool stop = false;

			for (i = 0; i < Math.Min(fileCount, 1); i++)
			{
				// The loop runs at most once, so the page's sheet is written a single time.
				now = SavePage( g, pdfDocument, page, now, max, pdfWriter, ref stop);
				if (stop)
				{
					break;
				}
			}

			// ベースファイルを閉じる
			try
			{
				pdfWriter.Close();
			}
			catch
			{
				result = ErrorNo.PDFCLOSE;
			}

			if (stop)
			{
				result = ErrorNo.SAVE_STOP;
			}

			nowPage = savePage;
			currentPage = saveCurrentPage;
			zoom = saveZoom;
      isPrinting = false;
      reCalc = true;
			windowOrg = saveWindowOrg;

			g.Dispose();
			hdc.Release();
			pdfDocument.Dispose();

			return result;
		}

    /// <summary>
    /// Lays out one sheet. It converts the stored sizes to pixels at the current dpi, splits the
    /// print areas into page bands and appends one rectangle per kept page to viewData.pageRect,
    /// returning how many it added. Nothing here clears pageRect or pageRectCount, so a second call
    /// on the same ViewData appends again. When pageArray is not null, each kept page also gets a
    /// PageData holding the sheet number.
    /// </summary>
    public int MakeItem(
      ViewData viewData,
      int sheetNo,
      ref List <PageData> pageArray
    )
    {
      int i;
      int j;
      int k;
      int pageIndex = 0;

      // The default font size times ten goes to ExTools.GetFontHeight, and the result is rescaled
      // by dpiY / 300. Row heights use it only when fontRatio is not exactly 1.0.
      int point = (int)(viewData.defFontPoint * 10);
      int defFontHeight = ExTools.GetFontHeight(point);

      defFontHeight = defFontHeight * dpiY / 300;

			// The font measurements are cached in fields, so sheets that share a default font are
			// measured once, until SetDpi clears the cache.
			if (defFontName != viewData.defFontName 
          || defFontPoint != viewData.defFontPoint)
      {
        defaultRowHeight = GetDefaultRowHeight(viewData.defFontName, viewData.defFontPoint);

				double ratio = GetCharSize(viewData.defFontName, viewData.defFontPoint, ref charWidth, ref charHeight);
				fontRatio = ratio;

				// At 960 dpi the padding term is fontRatio * (int)(13.44 + 2) = 15 * fontRatio
				// pixels. The divisor is the default row height turned from points into pixels: a
				// height of 13.5 points gives 13.5 * 960 / 72 = 180.
				heightRatio = (double)(charHeight + (fontRatio * (int)((0.014 * (double)dpiY) + 2))) / (double)(defaultRowHeight * (double)dpiY / 72);

				defFontName = viewData.defFontName;
        defFontPoint = viewData.defFontPoint;
      }

      SetDefaultFont(
        viewData.defFontName,
        viewData.defFontPoint,
        viewData.defFontStyle,
        viewData.defFontULine,
        charWidth);

      // Multiplying by dpi and dividing by 254 treats the paper size as 1/254-inch units. For
      // orientation 0 the sides are first computed with the dpi values swapped and then exchanged
      // below, so paperWidth ends up as paperInfo.Height * dpiX / 254. For example, 2100 x 2970 at
      // 960 dpi gives a paperWidth of 11225 and a paperHeight of 7937.
      if (viewData.orientation != 0) // 用紙の向きの設定
      {
        viewData.paperWidth = viewData.paperInfo.Width * dpiX / 254; // 用紙の幅を取得し、縦を基準としてセットする
        viewData.paperHeight = viewData.paperInfo.Height * dpiY / 254; // 用紙の高さを取得し、横を基準としてセットする
      }
      else
      {
        viewData.paperWidth = viewData.paperInfo.Width * dpiY / 254; // 用紙の幅を取得し、横を基準としてセットする
        viewData.paperHeight = viewData.paperInfo.Height * dpiX / 254; // 用紙の高さを取得し、縦を基準としてセットする
      }

      int tmp;
      if (viewData.orientation == 0)
      {
        tmp = viewData.paperWidth;
        viewData.paperWidth = viewData.paperHeight;
        viewData.paperHeight = tmp;
      }

      viewData.headerMargin = viewData.headerOrg * dpiY / 254; // ヘッダ、フッタにセットするマージンを計算する
      viewData.footerMargin = viewData.footerOrg * dpiY / 254;

      // Margins are multiplied by 10 before the same conversion. The rectangle holds the left,
      // top, right and bottom margins, not a position and a size, which is why later code
      // subtracts both X and Width from paperWidth.
      viewData.marginArea = new Rectangle(
        viewData.marginOrg.X * 10 * dpiX / 254,
        viewData.marginOrg.Y * 10 * dpiY / 254,
        viewData.marginOrg.Width * 10 * dpiX / 254,
        viewData.marginOrg.Height * 10 * dpiY / 254);

			// Each margin, including the header and footer margins, is raised to at least the
			// matching non-printable edge in invalidArea. invalidArea uses the same left, top,
			// right and bottom layout.
			if (viewData.marginArea.X < invalidArea.X)
			{
				viewData.marginArea.X = invalidArea.X;
			}

			if (viewData.marginArea.Y < invalidArea.Y)
			{
				viewData.marginArea.Y = invalidArea.Y;
			}

			if (viewData.marginArea.Width < invalidArea.Width)
			{
				viewData.marginArea.Width = invalidArea.Width;
			}

			if (viewData.marginArea.Height < invalidArea.Height)
			{
				viewData.marginArea.Height = invalidArea.Height;
			}

			if (viewData.headerMargin < invalidArea.Y)
			{
				viewData.headerMargin = invalidArea.Y;
			}

			if (viewData.footerMargin < invalidArea.Height)
			{
				viewData.footerMargin = invalidArea.Height;
			}

			int widthArrayElementCount = viewData.widthOrg.Length; // リストの列幅の要素数を取得する
			int heightArrayElementCount = viewData.heightOrg.Length; // リストの行高の要素数を取得する

			viewData.cellWidth = new int[widthArrayElementCount]; // リストの列幅の要素を確保する
			viewData.cellHeight = new int[heightArrayElementCount]; // リストの行高の要素を確保する

      double r51;
      double rr2 = 0;
      double rr3 = 0;

      // リストの列幅の要素分、ループする
			for (i = 0; i < widthArrayElementCount; i++)
			{
				// A column width is the stored width times the measured digit width, passed
				// through Tools.Round5 with 256, then scaled by the sheet scale percent with
				// integer division.
				viewData.cellWidth[i] = Tools.Round5((double)(viewData.widthOrg[i] * charWidth), 256d) * viewData.scale / 100;
			}

			// リストの行高の要素分、ループする
			for (i = 0; i < heightArrayElementCount; i++)
			{
				// r51 is used as points. The first branch turns it into pixels through dpiY / 72
				// and heightRatio; the second scales defFontHeight by r51 / 409.
				r51 = (double)viewData.heightOrg[i] / 100;

				int a;
				if(fontRatio == 1.0 )
				{
					a = (int)((r51 * heightRatio * dpiY / 72));
				}
				else
				{
					a = (int)((double)defFontHeight * r51 / 409);
				}

				rr3 = (double)a;

				viewData.cellHeight[i] = a * viewData.scale / 100;

				// Integer scaling drops fractions, so rr2 carries the lost part from row to row
				// and adds a whole pixel once it reaches 1. With scale 90 and a = 37, each row
				// gets 3330 / 100 = 33 and loses 0.3; the fourth such row gets 34 and leaves 0.2
				// carried. Rows of 0 or 1 pixel take no part in the carry.
				if (viewData.scale != 100 && viewData.cellHeight[i] > 1)
				{
					rr3 = rr3 * (double)viewData.scale / 100;
					rr2 = rr2 + (rr3 - viewData.cellHeight[i]);
					viewData.cellHeight[i] += (int)Math.Truncate(rr2);
					rr2 = rr2 - Math.Truncate(rr2);
				}
			}

      // The manual break searches below stop at Count - 1, so they check every entry but the last.
      int breakVIndex = viewData.breakV.Count - 1;
      int breakHIndex = viewData.breakH.Count - 1;
			int viewPageCount = 0;

      Rectangle[] printAreas = null;
      // A print area holds its first and last column in X and Width, and its first and last row in
      // Y and Height. The loop turns each last index into an exclusive end: X 2 and Width 5 with
      // 10 columns becomes Width 6. A negative X or Y means the whole span, a negative end takes
      // the start, and an end at or past the count is cut to the count. The array from viewData is
      // changed in place.
      if (document.PDFApplyPrintArea &&
        viewData.printAreas != null && viewData.printAreas.Length > 0)
      {
        printAreas = viewData.printAreas;
        for (int pa = 0; pa < printAreas.Length; pa++)
        {
          // X
          if (printAreas[pa].X < 0)
          {
            printAreas[pa].X = 0;
            printAreas[pa].Width = widthArrayElementCount;
          }
          else
          {
            if (printAreas[pa].Width < 0)
            {
              printAreas[pa].Width = printAreas[pa].X;
            }
            if (printAreas[pa].Width < widthArrayElementCount)
            {
              printAreas[pa].Width += 1;
            }
            else
            {
              printAreas[pa].Width = widthArrayElementCount;
            }
          }

          // Y
          if (printAreas[pa].Y < 0)
          {
            printAreas[pa].Y = 0;
            printAreas[pa].Height = heightArrayElementCount;
          }
          else
          {
            if (printAreas[pa].Height < 0)
            {
              printAreas[pa].Height = printAreas[pa].Y;
            }
            if (printAreas[pa].Height < heightArrayElementCount)
            {
              printAreas[pa].Height += 1;
            }
            else
            {
              printAreas[pa].Height = heightArrayElementCount;
            }
          }
        }
      }
      else
      {
        // Without print areas, or when PDFApplyPrintArea is off, one area covers every column and
        // row.
        printAreas = new Rectangle[] { 
          new Rectangle(0, 0, widthArrayElementCount, heightArrayElementCount) };
      }
      foreach (Rectangle re in printAreas)
      {
        // An area is laid out when it starts inside the sheet, or when the sheet has no columns
        // and no rows at all. In the second case both loops below run zero times, each list is
        // padded to two equal entries, and a single empty page (0, 0, -1, -1) results.
        if ((re.X == 0 && widthArrayElementCount == 0 && re.Y == 0 && heightArrayElementCount == 0) ||
          (re.X < widthArrayElementCount && re.Y < heightArrayElementCount))
        {
          List<int> vRect = new List<int>();
          List<int> hRect = new List<int>();

          // vRect collects column boundaries; each page band runs from one entry up to just before
          // the next one.
          int postion = viewData.paperWidth - viewData.marginArea.X - viewData.marginArea.Width; // 用紙の幅から横のマージンを引いた値のposition変数を作る
          int width = 0; // 幅を格納するwidth変数を作る

          vRect.Add(re.X); // リストに全列をトレースする要素を追加する

          // ページレイアウト設定範囲だけ繰り返す
          for (i = re.X; i < re.Width; i++)
          {
            // The loop adds up column widths. When the band overflows the printable width, a
            // column that overflows on its own gets a band of its own; otherwise a boundary is
            // placed at the current column and i steps back so that column starts the next band.
            // With printable width 1000 and widths 400, 400, 400, the third column overflows at
            // 1200, boundary 2 is added and the column is counted again, and the area end adds 3,
            // giving bands 0-1 and 2.
            width += viewData.cellWidth[i]; // 幅に列幅を足す

            // 幅が横幅より大きい場合
            if (width > postion && overFit == false)
            {
              // リストの列のページ分割の要素が、リストの列のトレースの最大の要素と同じ場合
              if (i == vRect[vRect.Count - 1])
              {
                vRect.Add(i + 1); // リストの列のページ分割の要素を足す
                width = 0; // 幅を0につくる
              }
              else
              {
                vRect.Add(i); // リストの列のページ分割の要素を足す
                i--; // iを1減らす
                width = 0; // 幅を0につくる
              }
            }
            else
            {
              // ページ分割の列の要素分、ループする
              for (j = 0; j < breakVIndex; j++)
              {
                // リストのページ分割の列の要素がトレースの列の要素と同じという条件が成り立つまでループする
                if (viewData.breakV[j] == i + 1)
                {
                  break;
                }
              }
              // 列のページ分割の要素数とトレースの列の要素が同じ、
              // もしくはリストの列のwidthがトレースの列の最大の要素と同じ場合
              if (j < breakVIndex || re.Width == i + 1)
              {
                // 列の幅の要素が0より大きい場合
                if (width > 0)
                {
                  // At a manual break or the area's last column the band is closed. If nothing has
                  // been added since the last boundary, that boundary is moved instead, so no
                  // empty band is made.
                  vRect.Add(i + 1); // リストの列のページ分割の要素を足す
                }
                else
                {
                  // ページ分割の列の要素数を足したページ分割の列の要素数に直す
                  vRect[vRect.Count - 1] = i + 1;
                }
                width = 0; // 幅を0につくる
              }
            }
          }

          // リストの列のページ分割の要素が1つだけの場合
          if (vRect.Count == 1)
          {
            // Reached when the loop added no boundary, as with no columns in the area or only
            // zero-width columns. Adding the loop end makes one band.
            vRect.Add(i); // リストの列のページ分割の要素を足す
          }

          postion = viewData.paperHeight - viewData.marginArea.Y - viewData.marginArea.Height; // 用紙の高さから縦のマージンを引いた値のposition変数を作る
          width = 0; // 幅を格納するwidth変数を作る

          hRect.Add(re.Y); // リストに全行をトレースする要素を追加する

          // ページレイアウト設定範囲だけ繰り返す
          for (i = re.Y; i < re.Height; i++)
          {
            // Rows are split the same way against the printable height, with breakH used for
            // manual breaks.
            width += viewData.cellHeight[i]; // 幅に行高を足す

            if (width > postion && overFit == false) // 幅が縦幅より大きい場合
            {
              // リストの行のページ分割の要素が、リストの行のトレースの最大の要素と同じ場合
              if (i == hRect[hRect.Count - 1])
              {
                hRect.Add(i + 1); // リストの行のページ分割の要素を足す
                width = 0; // 幅を0につくる
              }
              else
              {
                hRect.Add(i); // リストの行のページ分割の要素を足す
                i--; // iを1減らす
                width = 0; // 幅を0につくる
              }
            }
            else
            {
              // ページ分割の行の要素分、ループする
              for (j = 0; j < breakHIndex; j++)
              {
                // リストのページ分割の行の要素がトレースの行の要素と同じという条件が成り立つまでループする
                if (viewData.breakH[j] == i + 1)
                {
                  break;
                }
              }

              // 行のページ分割の要素数とトレースの行の要素が同じ、
              // もしくはリストの行のheightがトレースの行の最大の要素と同じ場合
              if (j < breakHIndex || re.Height == i + 1)
              {
                // 行の幅の要素が0より大きい場合
                if (width > 0)
                {
                  hRect.Add(i + 1); // リストの行のページ分割の要素を足す
                }
                else
                {
                  // ページ分割の行の要素数を足したページ分割の行の要素数に直す
                  hRect[hRect.Count - 1] = i + 1;
                }
                width = 0; // 幅を0につくる
              }
            }
          }

          // リストの行のページ分割の要素が1つだけの場合
          if (hRect.Count == 1)
          {
            hRect.Add(i); // リストの行のページ分割の要素を足す
          }

          // FromTo is built from viewData.area. Its Check decides which candidate pages are kept,
          // by a running page number that starts at 1.
          FromTo info = new FromTo(viewData.area);
          int k2;
          int k3;
          int t;


          k2 = vRect.Count;
          k3 = hRect.Count;
          // With order 1 the outer loop runs over row bands, so pages go across before down;
          // otherwise pages go down each column band first.
          if (viewData.order == 1) // 行順にセットされている場合
          {
            k2 = hRect.Count;
            k3 = vRect.Count;
          }

          // Rectの列幅のループ
          for (i = 1; i < k2; i++)
          {
            // Rectの行高幅のループ
            for (j = 1; j < k3; j++)
            {
              // pageIndex counts every candidate page, kept or not, across all the print areas of
              // this sheet.
              pageIndex++;

              if (info.Check(pageIndex))
              {
                if (pageArray != null)
                {
                  PageData pd = new PageData();
                  pd.sheetNo = sheetNo;
                  // pageRectCount is read before it is increased, so pageNo is the zero-based
                  // index of this page within the sheet.
                  pd.pageNo = viewData.pageRectCount;

                  pageArray.Add(pd);
                }

                viewPageCount++;
                // allPage grows by one for every kept page.
                allPage++;

                // 行順時の処理
                if (viewData.order == 1)
                {
                  // 表示ページ数要素に、表示ページ数を足す
                  viewData.pageRect.Add(new Rectangle(
                    vRect[j - 1],
                    hRect[i - 1],
                    vRect[j] - 1,
                    hRect[i] - 1));
                }
                else
                {
                  // 表示ページ数要素に、表示ページ数を足す
                  viewData.pageRect.Add(new Rectangle(
                    vRect[i - 1],
                    hRect[j - 1],
                    vRect[i] - 1,
                    hRect[j] - 1));
                }
                // A page rectangle stores its first column and row in X and Y, and its last column
                // and row, inclusive, in Width and Height. The drawing methods compare cell index
                // ranges against it with inclusive tests on both ends.
                viewData.pageRectCount++; // リストの画面数を加算する
              }
            }
          }

          // 「オーバーフィットする」の場合
          if (overFit)
          {
            // With overFit, each band whose total size exceeds the printable size is scaled down
            // in proportion. For columns the target is first reduced by the number of columns in
            // the sheet: with printable width 1000, band width 1250 and 10 columns the target is
            // 990, and a 500-pixel column becomes 500 * 990 / 1250 = 396. Rows use the printable
            // height unchanged.
            t = vRect.Count;

            k = hRect.Count;
            // 列のページ分割ごとにループする
            for (i = 1; i < t; i++)
            {
              postion = viewData.paperWidth - viewData.marginArea.X - viewData.marginArea.Width; // 変数positionを作り、用紙の幅から横のマージンを引いた値に初期化する
              width = 0; // 変数widthを作り0に初期化する
              // リストの列のページ分割の要素-(リストの列のページ分割の要素-1)のループ
              for (j = vRect[i - 1]; j < vRect[i]; j++)
              {
                width += viewData.cellWidth[j]; // 変数widthにリストの列幅の要素を足す
              }

              // 変数positionが変数widthより小さい場合
              if (postion < width)
              {
                postion -= viewData.cellWidth.Length; // 変数positionを、変数positionからリストの列幅の要素数をひいた値に書き換える

                // リストの列のページ分割の要素-(リストの列のページ分割の要素-1)のループ
                for (j = vRect[i - 1]; j < vRect[i]; j++)
                {
                  viewData.cellWidth[j] = viewData.cellWidth[j] * postion / width; // リストの列幅の要素を、リストの列幅の要素に変数positionを掛けた数を変数widthで割った値に書き換える
                }
              }
            }

            // 行のページ分割ごとにループする
            for (i = 1; i < k; i++)
            {
              postion = viewData.paperHeight - viewData.marginArea.Y - viewData.marginArea.Height; // 変数positionを作り、用紙の高さから縦のマージンを引いた値に初期化する
              width = 0; // 変数widthを作り0に初期化する
              // リストの行のページ分割の要素-(リストの行のページ分割の要素-1)のループ
              for (j = hRect[i - 1]; j < hRect[i]; j++)
              {
                width += viewData.cellHeight[j]; // 変数widthにリストの行高の要素を足す
              }

              // 変数positionが変数widthより小さい場合
              if (postion < width)
              {
                // リストの行のページ分割の要素-(リストの行のページ分割の要素-1)のループ
                for (j = hRect[i - 1]; j < hRect[i]; j++)
                {
                  viewData.cellHeight[j] = viewData.cellHeight[j] * postion / width; // リストの行高の要素を、リストの行高の要素に変数positionを掛けた数を変数widthで割った値に書き換える
                }
              }
            }
          }
        }
      }

      viewData.isComplete = true; // データ初期化が終了したことを示すisCompleteを有効にする
      return viewPageCount;
    }




    /// <summary>
    /// Measures the digit 9 in the given font at dpiY and returns the font's line spacing divided
    /// by its em size. The pixel size of the font comes from Tools.Round5 of dpiY * points with 72.
    /// MakeItem stores the ratio in fontRatio, and any value other than exactly 1.0 switches row
    /// heights to the defFontHeight formula.
    /// </summary>
    public double GetCharSize(string fontName, double fontPoint, ref int cWidth, ref int cHeight)
    {
      Hdc hdc = new Hdc( "");
      Graphics graphics = Graphics.FromHdc(hdc.HDC);

			Font fnt = new Font(fontName, (float)Tools.Round5(dpiY * fontPoint, 72d), FontStyle.Regular, GraphicsUnit.Pixel, 0);

      Size size = MeasureText( graphics, "9", fnt);
      cWidth = size.Width;
      cHeight = size.Height;

      // 対象フォントの高さとサイズの比率を算出する
      double ratio = fnt.Height / (fnt.Size);

      fnt.Dispose();
      graphics.Dispose();
      hdc.Dispose();

      return ratio;
    }

		/// <summary>
		/// 文字サイズを取得する
		/// </summary>
		/// <param name="fontName">フォント</param>
		/// <param name="fontPoint">ポイント</param>
		/// <param name="dpiY">dpi</param>
		/// <param name="cWidth">文字幅</param>
		/// <param name="cHeight">文字高</param>
		/// <returns>倍率</returns>
		public static double GetSectionCharSize(string fontName, double fontPoint, int dpiY, ref int cWidth, ref int cHeight)
		{
			// Same measurement as GetCharSize, but static, with dpiY passed in instead of read
			// from the field.
			Hdc hdc = new Hdc("");
			Graphics graphics = Graphics.FromHdc(hdc.HDC);

			Font fnt = new Font(fontName, (float)Tools.Round5(dpiY * fontPoint, 72d), FontStyle.Regular, GraphicsUnit.Pixel, 0);

			Size size = MeasureText(graphics, "9", fnt);
			cWidth = size.Width;
			cHeight = size.Height;

			// 対象フォントの高さとサイズの比率を算出する
			double ratio = fnt.Height / (fnt.Size);

			fnt.Dispose();
			graphics.Dispose();
			hdc.Dispose();

			return ratio;
		}
    /// <summary>
    /// Returns a default row height in points for the font. The size is turned into 96-dpi pixels
    /// by 4/3, the text metrics are combined with descent and leading adjustments, and the pixel
    /// total goes back to points by 3/4. With tmHeight 18, no external leading, tmDescent 4 and
    /// tmInternalLeading 3: descent is 4, offset is 1, the height is 18 + 0 + 1 + 1 = 20 pixels,
    /// and 15 points are returned.
    /// </summary>
    public static double GetDefaultRowHeight(string fontName, double fontPoint)
    {
      float pt = (float)(fontPoint * 4d / 3d);

      Font fnt = new Font(fontName, pt,
        FontStyle.Regular, GraphicsUnit.Pixel, 0);

      Hdc hdc = new Hdc( "");
      Graphics graphics = Graphics.FromHdc(hdc.HDC);
      TEXTMETRIC tm = GetTextMetrics(graphics, fnt);

      graphics.Dispose();
      hdc.Release();

      fnt.Dispose();




      // descent stays 4 when tmDescent is 0 or less, becomes 3 when it is 1, and takes tmDescent
      // when it is above 1.
      int descent = 4;
      if (tm.tmDescent > 1)
      {
        // WindowsXPの場合
        descent = tm.tmDescent;
      }
      else
      {
        // Windows2000の場合
        if (tm.tmDescent > 0)
        {
          descent = 3;
        }
      }

      // externalLeadingが0だった場合は1にする
      int offset = 0;
      // offset is +1 with no external leading, -1 for an even non-zero leading, and 0 for an odd
      // one.
      if (tm.tmExternalLeading == 0)
      {
        offset = 1;
      }
      else
      {
        // externalLeadingが2で割り切れる場合は-1にする
        if (tm.tmExternalLeading % 2 == 0)
        {
          offset = -1;
        }
      }

      double height = tm.tmHeight + tm.tmExternalLeading + Math.Abs(descent - tm.tmInternalLeading) + offset;

      return height * 3.0 / 4.0;
    }

    /// <summary>
    /// Selects an HFONT made from the font into the Graphics' device context, reads the metrics and
    /// puts the old font back. The finally block deletes the HFONT and releases the device context
    /// even if a call throws, since the Graphics cannot be used while its HDC is held.
    /// </summary>
    public static TEXTMETRIC GetTextMetrics(System.Drawing.Graphics graphics, Font font)
    {
      IntPtr hdc = graphics.GetHdc();
      TEXTMETRIC tm;

      IntPtr hFont = font.ToHfont();
      try
      {
        IntPtr hOldFont = SelectObject(hdc, hFont);

        GetTextMetrics(hdc, out tm);

        SelectObject(hdc, hOldFont);
      }
      finally
      {
        DeleteObject(hFont);
        graphics.ReleaseHdc(hdc);
      }

      return tm;
    }

    /// <summary>
    /// Returns the GDI extent of the text in the font. The HFONT made by ToHfont is selected;
    /// selecting the previous font back returns that HFONT, which is then deleted.
    /// </summary>
    public static Size MeasureText( Graphics graphics, string text, Font font)
    {
      Size size = new Size( 0, 0);
      IntPtr hdc = graphics.GetHdc();
      IntPtr hf1 = SelectObject(hdc, font.ToHfont());

      GetTextExtentPoint32(hdc, text, text.Length, out size);

      DeleteObject(SelectObject(hdc, hf1));

      graphics.ReleaseHdc(hdc);

      return size;
    }

		/// <summary>
		/// Asks draw for a pattern fill bitmap in the given foreground and background colours.
		/// </summary>
		public Bitmap GetPattern( short pattern, int foreColor, int backColor)
		{
			return draw.GetPatternBitmap( pattern, foreColor, backColor);
		}

		/// <summary>
		/// Draws one page in a fixed order. Cell positions are computed first, fills and patterns
		/// are drawn only when isShowReportFrame is true, and then come cell text, shapes and
		/// canvas images, so each later item paints over the earlier ones.
		/// </summary>
		void OnDraw( ViewGraphics g, ViewData viewData, Rectangle rcPaint, bool isShowReportFrame)
		{
			CalcRect(viewData, true);

			if (isShowReportFrame)
			{
				DrawBaseColor(viewData, rcPaint);

				// パターンの描画
				DrawPatternLine(viewData, rcPaint);
			}

			// テキストの描画
			DrawText(viewData, rcPaint);

			DrawShape(g, viewData, rcPaint);

			// キャンバス画像の描画
			DrawCanvasImage(g, viewData, rcPaint);
		}

		/// <summary>
		/// Recomputes viewData.offset and the cell rectangles only while reCalc is true, then
		/// clears the flag; callers set reCalc to force another pass.
		/// </summary>
		void CalcRect( ViewData viewData, bool isDraw)
		{
			// ドキュメントチェック
			if (document == null || !document.IsValid)
			{
				return;
			}

      // 配置計算が必要なとき
      if (reCalc)
      {
        if (isDraw)
        {
          // With isDraw set, the centring offset is reset, so MetaDraw measures the content from
          // the plain margin position.
          viewData.offset.X = 0;
          viewData.offset.Y = 0;
        }

				// 中央揃え
				if (viewData.center != 0)
				{
					if (isDraw)
					{
						// The first CalcRect2 gives MetaDraw cell positions to measure. MetaDraw
						// then sets the centring offset, and the CalcRect2 call below recomputes
						// the cells with it.
						CalcRect2(viewData);
                        MetaDraw(viewData);
                    }
                }

        // 印刷中
        if (isPrinting)
        {
          if (isDraw)
          {
            // When printing, the offset moves back by the non-printable edge less a small
            // allowance of (dpi / 10 + 9) / 8 pixels, which is 13 at 960 dpi.
            viewData.offset.X -= invalidArea.X - (dpiX/10 + 9)/8;
            viewData.offset.Y -= invalidArea.Y - (dpiY/10 + 9)/8;
          }
        }

        CalcRect2(viewData);

        reCalc = false;
      }
    }

    /// <summary>
    /// Draws the page invisibly into an in-memory EMF+ metafile at zoom 100 to find the bounds of
    /// what would be drawn, then centres the content on the paper through viewData.offset. draw's
    /// graphics, NoDraw, MetaOut and zoom settings are switched for this pass and restored at the
    /// end. reCalc is left true so the next CalcRect recomputes with the new offset.
    /// </summary>
    void MetaDraw( ViewData viewData)
    {
      // Clearing reCalc first lets DrawShape run during this pass, since it returns early while
      // printing with reCalc set.
      reCalc = false;

      int nowZoom = zoom;
      zoom = 100;

      ViewGraphics saveViewGraphics = draw.ViewGraphics;

      // A Graphics for the whole screen supplies the reference device context that the metafile is
      // created against; its handle is released right after.
      Graphics graphicsOrg = Graphics.FromHwnd(IntPtr.Zero);
      IntPtr hdc = graphicsOrg.GetHdc();

      MemoryStream stream = new MemoryStream();
      System.Drawing.Imaging.Metafile metafile = new System.Drawing.Imaging.Metafile(
        stream,
        hdc,
        System.Drawing.Imaging.EmfType.EmfPlusOnly);

      graphicsOrg.ReleaseHdc(hdc);
      graphicsOrg.Dispose();

      Graphics graphics = Graphics.FromImage(metafile);
      graphics.PageUnit = GraphicsUnit.Pixel;

      ViewGraphics dg = new ViewGraphics(graphics, 0);
      draw.ViewGraphics = dg;
      draw.NoDraw = true;
      draw.MetaOut = true;

      draw.PageZoom = 96d * viewData.scale / 100d;
      draw.Zoom = zoom * viewData.scale / 100;

			Rectangle rcPaint = new Rectangle(0, 0, 32767, 32767);

			DrawBaseColor(viewData, rcPaint);

      // パターンの描画
      DrawPatternLine(viewData, rcPaint);

      // テキストの描画
      DrawText(viewData, rcPaint, true);

			DrawShape(dg, viewData, rcPaint);

      // The recording Graphics and the metafile are disposed so the stream holds the finished
      // file. The stream is then read back from the start to get the metafile header.
      graphics.Dispose();
      metafile.Dispose();

      stream.Seek(0, SeekOrigin.Begin);
      metafile = new System.Drawing.Imaging.Metafile(stream);

      System.Drawing.Imaging.MetafileHeader header = metafile.GetMetafileHeader();

      // Bit 1 of center centres horizontally and bit 2 vertically. The bounds include the margin
      // already in the cell positions, so it is subtracted: paperWidth 7937 with bounds from 600
      // to 5600 gives (7937 - 5000) / 2 - 600 = 868. A negative result is clamped to 0.
      if ((viewData.center & 1) != 0)
      {
        viewData.offset.X = (viewData.paperWidth - (header.Bounds.Right - header.Bounds.X)) / 2 - header.Bounds.X;
      }
      if ((viewData.center & 2) != 0)
      {
        viewData.offset.Y = (viewData.paperHeight - (header.Bounds.Bottom - header.Bounds.Y)) / 2 - header.Bounds.Y;
      }
      if (viewData.offset.X < 0)
      {
        viewData.offset.X = 0;
      }
      if (viewData.offset.Y < 0)
      {
        viewData.offset.Y = 0;
      }

      metafile.Dispose();
      zoom = nowZoom;

      draw.NoDraw = false;

      draw.PageZoom = 96d * viewData.scale / 100d;
      draw.Zoom = zoom * viewData.scale / 100;
      draw.ViewGraphics = saveViewGraphics;
      draw.MetaOut = false;

      reCalc = true;
    }

    /// <summary>
    /// Fills cd.end with pixel edges (left, top, right, bottom) at 100 percent for each cell that
    /// overlaps the selected page and has at least one non-zero column and one non-zero row. Other
    /// cells keep their previous end value.
    /// </summary>
    void CalcRect2( ViewData viewData)
    {
        int cds = viewData.dataCount;

        int o;

        int cx = 0;
        int cy = 0;

        // Waits, sleeping one millisecond per check, until the sheet has at least one page
        // rectangle, since every lookup below indexes pageRect.
        while(viewData.pageRect.Count == 0)
        {
          System.Threading.Thread.Sleep(1);
        }

        int pg;

        // The page index is clamped to the last page and to zero.
        if (nowPage < viewData.pageRect.Count)
        {
        	pg = nowPage;
        }
        else
        {
        	pg = viewData.pageRect.Count - 1;
        }

        if (pg < 0)
        {
        	pg = 0;
        }

        for (int i = 0; i < cds; i++)
        {
          CellData cd = viewData.cellData[i];
          Rectangle pageRect = viewData.pageRect[pg];

            // Cell and page ranges are inclusive index ranges. A cell overlaps when its last
            // column reaches the page's first column and its first column is not past the page's
            // last column, and likewise for rows.
            if (cd.start.Width >= pageRect.X &&
              cd.start.X <= pageRect.Width &&
              cd.start.Height >= pageRect.Y &&
              cd.start.Y <= pageRect.Height)
            {
              bool draw = true;

              // draw ends false when any spanned column has a width. Only then does the row check
              // run, and only a cell with both a visible column and a visible row gets a
              // rectangle.
              for (o = cd.start.X; o <= cd.start.Width && o < viewData.cellWidth.Length; o++)
              {
                if (viewData.cellWidth[o] != 0)
                {
                  draw = false;
                  break;
                }
              }

              if (draw != true)
              {
                draw = true;

                for (o = cd.start.Y; o <= cd.start.Height && o < viewData.cellHeight.Length; o++)
                {
                  if (viewData.cellHeight[o] != 0)
                  {
                    draw = false;
                    break;
                  }
                }

                if (draw != true)
                {
                  // The left edge starts at the margin plus the centring offset and moves by the
                  // columns between the page start and the cell start. With the page starting at
                  // column 3, a cell at column 5, widths of 100 and a margin of 300, cx is 500; a
                  // cell that starts left of the page gets a smaller cx.
                  cx = viewData.marginArea.X + viewData.offset.X;
                  cy = viewData.marginArea.Y + viewData.offset.Y;

                  for (o = cd.start.X; o < pageRect.X && o < viewData.cellWidth.Length; o++)
                  {
                    cx -= viewData.cellWidth[o];
                  }
                  for (o = pageRect.X; o < cd.start.X && o < viewData.cellWidth.Length; o++)
                  {
                    cx += viewData.cellWidth[o];
                  }

                  for (o = cd.start.Y; o < pageRect.Y && o < viewData.cellHeight.Length; o++)
                  {
                    cy -= viewData.cellHeight[o];
                  }
                  for (o = pageRect.Y; o < cd.start.Y && o < viewData.cellHeight.Length; o++)
                  {
                    cy += viewData.cellHeight[o];
                  }

                  // Width and Height start at the left and top edges and gain the spanned sizes,
                  // so they hold the right and bottom edges; a cell over columns 5 and 6 in the
                  // example above ends at 700.
                  Rectangle rect = new Rectangle(cx, cy, cx, cy);

                  for (o = cd.start.X; o <= cd.start.Width && o < viewData.cellWidth.Length; o++)
                  {
                    rect.Width += viewData.cellWidth[o];
                  }

                  for (o = cd.start.Y; o <= cd.start.Height && o < viewData.cellHeight.Length; o++)
                  {
                    rect.Height += viewData.cellHeight[o];
                  }

                  cd.end = rect;

                  viewData.cellData[i] = cd;
                }
              }
            }
        }
    }
    
    /// <summary>
    /// Paints only the pattern fills of visible cells on the page, passing true as PatternOut's
    /// last argument, and reads each cell's attribute index from the document stream at cd.pos.
    /// </summary>
    void DrawBaseColor( ViewData viewData, Rectangle rcPaint)
    {
      // ドキュメントチェック
      if (document == null || !document.IsValid)
      {
        return;
      }

      CellAttrInfo prevAttr = new CellAttrInfo(); // 属性情報を格納する変数を作る
      int attrIndex = 0; // 属性情報インデックスを作る
      Rectangle draw;

 			int pg = nowPage < viewData.pageRect.Count ? nowPage : viewData.pageRect.Count - 1;
 			if (pg < 0)
 			{
 				pg = 0;
 			}

      foreach (CellData cd in viewData.cellData)
      {
        Rectangle pageRect = viewData.pageRect[pg];

        if (cd.start.Width >= pageRect.X &&
          cd.start.X <= pageRect.Width &&
          cd.start.Height >= pageRect.Y &&
          cd.start.Y <= pageRect.Height)
        {
          bool isDraw = true;

          int o;

          for (o = cd.start.X; o <= cd.start.Width && o < viewData.cellWidth.Length; o++)
          {
            if (viewData.cellWidth[o] != 0)
            {
              isDraw = false;
              break;
            }
          }

          if (!isDraw)
          {
            isDraw = true;

            for (o = cd.start.Y; o <= cd.start.Height && o < viewData.cellHeight.Length; o++)
            {
              if (viewData.cellHeight[o] != 0)
              {
                isDraw = false;
                break;
              }
            }

            if (!isDraw)
            {
              // cd.end is scaled by the view zoom percent, and cdx turns its edges into a size for
              // the intersection test with rcPaint.
              draw = cd.end; // エンド情報からRect情報を取得する

              // 拡大率/縮小率を考慮する

              draw = new Rectangle(
                draw.X * zoom / 100, draw.Y * zoom / 100,
                draw.Width * zoom / 100, draw.Height * zoom / 100);

              Rectangle cdx = new Rectangle(
                draw.X, draw.Y,
                draw.Width - draw.X, draw.Height - draw.Y);

              if (rcPaint.IntersectsWith(cdx))
              {
                // A cell record in the document starts with its attribute index, which selects the
                // entry in attrInfo.
                document.Seek(cd.pos, SeekOrigin.Begin); // メインセルデータの現在位置によって、シークの戻り値をカレントに代入する
                document.Read(ref attrIndex); // 該当するセルの属性情報のインデックス値を取得する

                prevAttr = viewData.attrInfo[attrIndex]; // 属性情報配列から、該当属性情報をRに代入する

                // パターン描画

                if (prevAttr.fls != 0)
                {
                  this.draw.PatternOut(draw, prevAttr.fls,
                    prevAttr.icvFore, prevAttr.icvBack, true);
                }
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Draws the pattern fills, the four borders and the diagonals of each visible cell on the
    /// page. drawPrev and prevAttr remember the last cell drawn, so a left border that matches the
    /// previous cell's right border on the shared edge is not drawn twice.
    /// </summary>
    void DrawPatternLine( ViewData viewData, Rectangle rcPaint)
    {
      // ドキュメントチェック
      if (document == null || !document.IsValid)
      {
        return;
      }

      CellAttrInfo R = new CellAttrInfo(); // 属性の内容を格納する変数を作る
      CellAttrInfo prevAttr = new CellAttrInfo(); // 1つ前に描画したセルの属性を保存する変数を作る
      int i; // ループ用のint変数を作る
			int attr = 0;
      Rectangle draw;
			bool drawPrev = false;

 			int pg = nowPage < viewData.pageRect.Count ? nowPage : viewData.pageRect.Count - 1;
 			if (pg < 0)
 			{
 				pg = 0;
 			}

      int cds = viewData.dataCount;

      for (i = 0;  i < cds; i++)
      {
        CellData cd = viewData.cellData[i];
        Rectangle pageRect = viewData.pageRect[pg];

        if (cd.start.Width < pageRect.X ||
            cd.start.X > pageRect.Width ||
            cd.start.Height < pageRect.Y ||
            cd.start.Y > pageRect.Height)
        {
					// A cell off the page breaks the chain, so the next cell's left border is
					// drawn.
					drawPrev = false;
          continue; // 次のループ
        }

        bool isDraw = true;
        int o;

        for (o = cd.start.X; o <= cd.start.Width && o < viewData.cellWidth.Length; o++)
        {
          if (viewData.cellWidth[o] != 0)
          {
            isDraw = false;
            break;
          }
        }

        if (isDraw)
        {

        }
        else
        {
          isDraw = true;

          for (o = cd.start.Y; o <= cd.start.Height && o < viewData.cellHeight.Length; o++)
          {
            if (viewData.cellHeight[o] != 0)
            {
              isDraw = false;
              break;
            }
          }

          if (isDraw)
          {

          }
          else
          {
						draw = cd.end; // エンド情報からRect情報を取得する

						// 拡大率/縮小率を考慮する
						draw = new Rectangle(
							draw.X * zoom / 100, 
							draw.Y * zoom / 100,
							draw.Width * zoom / 100, 
							draw.Height * zoom / 100);

						document.Seek(cd.pos, SeekOrigin.Begin); // メインセルデータの現在位置によって、シークの戻り値をカレントに代入する
						document.Read(ref attr); // 該当するセルの属性情報のインデックス値を取得する

						R = viewData.attrInfo[attr]; // 属性情報配列から、該当属性情報をRに代入する

						// The hit test reaches 15 pixels further left and further up than the
						// cell, while its right and bottom edges stay, so borders of cells just
						// outside the top-left of the paint area are still drawn.
						Rectangle cdx = new Rectangle(draw.X - 15, draw.Y - 15, draw.Width - draw.X + 15, draw.Height - draw.Y + 15);
						if (rcPaint.IntersectsWith(cdx))
						{
              // パターン描画
              if (R.fls != 0)
              {
                // Here PatternOut gets false as its last argument, unlike the base colour pass.
                this.draw.PatternOut(draw, R.fls, R.icvFore, R.icvBack, false);
              }
              // 上罫線
              if (R.dgTop != 0)
              {
                // Border styles are shifted into the top byte before they go to LineOut together
                // with the border colour.
                this.draw.LineOut(
                  draw.X, draw.Y, draw.Width,
                  draw.Y, R.dgTop << 24, R.icvTop);
              }

              // 下罫線
              if (R.dgBottom != 0)
              {
                this.draw.LineOut(
                  draw.X, draw.Height, draw.Width,
                  draw.Height, R.dgBottom << 24, R.icvBottom);
              }

              // 前セルの罫線が前々セルと連続な右罫線の時はスキップ
              if (R.dgLeft != 0)
              {
                bool doDraw = true;


                if (drawPrev)
                {
                  // The left border is skipped when the previous drawn cell covers the same rows,
                  // ends in the column just before this one, has a non-zero first column width and
                  // has a right border of the same style.
                  CellData prevCell = viewData.cellData[i - 1];
                  if (cd.start.Y == prevCell.start.Y &&
                      cd.start.Height == prevCell.start.Height &&
                      cd.start.X - 1 == prevCell.start.Width &&
                      viewData.cellWidth[prevCell.start.X] != 0 &&
                      prevAttr.dgRight == R.dgLeft)
                  {
                    doDraw = false;
                  }
                }

                // 左罫線
                if (doDraw)
                {
                  this.draw.LineOut(
                    draw.X, draw.Y, draw.X,
                    draw.Height, R.dgLeft << 24, R.icvLeft);
                }
              }

              // 右罫線
              if (R.dgRight != 0)
              {
                this.draw.LineOut(
                  draw.Width, draw.Y, draw.Width,
                  draw.Height, R.dgRight << 24, R.icvRight);
              }

              // 斜線
              switch (R.grbitDiag)
              {
                // Diagonal 1 runs from top-left to bottom-right, 2 from bottom-left to top-right,
                // and 3 draws both.
                case 1:
                  this.draw.LineOut(
                    draw.X, draw.Y, draw.Width, draw.Height,
                    R.dgDiag << 24, R.icvDiag);
                  break;

                case 2:
                  this.draw.LineOut(
                    draw.X, draw.Height, draw.Width, draw.Y,
                    R.dgDiag << 24, R.icvDiag);
                  break;

                case 3:
                  this.draw.LineOut(
                    draw.X, draw.Y, draw.Width, draw.Height,
                    R.dgDiag << 24, R.icvDiag);
                  this.draw.LineOut(
                    draw.X, draw.Height, draw.Width, draw.Y,
                    R.dgDiag << 24, R.icvDiag);
                  break;
							}
							prevAttr = R; // prevAttrに該当する属性情報を設定する
							drawPrev = true; // 前のセルを描画したことを示す
						}
					}
				}
      }
    }

		/// <summary>
		/// セルデータを描画する
		/// </summary>
		/// <param name="viewData">ビューデータ</param>
		/// <param name="rcPaint">描画サイズ</param>
		void DrawText(
			ViewData viewData,
			Rectangle rcPaint)
		{
			// This is the normal drawing path: text is drawn without the metafile flag.
			DrawText(viewData, rcPaint, false);
		}

    /// <summary>
    /// セルデータを描画する
    /// </summary>
    /// <param name="viewData">ビューデータ</param>
    /// <param name="rcPaint">描画サイズ</param>
    /// <param name="isMetaDraw">メタファイル作成のフラグ</param>
    void DrawText(
      ViewData viewData,
      Rectangle rcPaint,
      bool isMetaDraw
    )
    {
      // ドキュメントチェック
      if (document == null || !document.IsValid)
      {
        return;
      }

      // Draws the text of each visible cell that has option data. The draw rectangle starts wide
      // open to the right so text can spill over its neighbours, and is then limited by the
      // nearest cells with data on the same row. It is cut to the cell itself for merged cells,
      // for alc 5 or 7, and for alcV 3 or 4 or wrapped text unless alc is 6.
      CellAttrInfo R = new CellAttrInfo(); // 属性の内容を格納する変数を作る
      int attr = 0;
      int cells = 0;
      int textinfocnt = 0;
      TextInfo[] textInfo;
      int i;
      int j = 0;
      Rectangle rect;
      Rectangle drawRect = new Rectangle(0, 0, 0, 0);
      Rectangle CL;
			int pos = 0;
			int width;
			// zoomV combines the view zoom and the sheet scale as percents; it is used to inset
			// the zoomed text rectangle.
			int zoomV = zoom * viewData.scale / 100;
			bool calcACharWidth = false;
			int charWidthZoomV = 0;

			int nowPageTmp = nowPage < viewData.pageRect.Count ? nowPage : viewData.pageRect.Count - 1;
 			if (nowPageTmp < 0)
 			{
 				nowPageTmp = 0;
 			}

			int k = viewData.dataCount;

      for (i = 0; i < k; i++)
      {
        CellData cd = viewData.cellData[i];
        Rectangle pageRect = viewData.pageRect[nowPageTmp];

        if (cd.start.Width >= pageRect.X &&
          cd.start.X <= pageRect.Width &&
          cd.start.Height >= pageRect.Y &&
          cd.start.Y <= pageRect.Height)
        {
          bool isDraw = true;

          for (pos = cd.start.X; pos <= cd.start.Width && pos < viewData.cellWidth.Length; pos++)
          {
            if (viewData.cellWidth[pos] != 0)
            {
              isDraw = false;
              break;
            }
          }

          if (!isDraw)
          {
            isDraw = true;

            for (pos = cd.start.Y; pos <= cd.start.Height && pos < viewData.cellHeight.Length; pos++)
            {
              if (viewData.cellHeight[pos] != 0)
              {
                isDraw = false;
                break;
              }
            }

            if (!isDraw)
            {
              document.Seek(cd.pos, SeekOrigin.Begin);// メインセルデータの現在位置によって、シークの戻り値をトレースする値に代入する
              document.Read(ref attr); // 該当するセルの属性情報のインデックス値を取得する
              // The second field of the cell record is the option data count; 0 means there is no
              // text to draw.
              document.Read(ref cells); // 該当するセルのオプションデータの数を取得する

              // オプションデータがある場合
              if (cells != 0)
              {
                // 文字列の区間情報の数を取得する
                textinfocnt = document.GetTextInfoCount();
                textInfo = new TextInfo[textinfocnt]; // 文字列の区間情報の数の文字列の区間情報を確保する

                for (j = 0; j < textinfocnt; j++)
                {
                  textInfo[j] = new TextInfo();
                }

                // ReadTextInfo fills the preallocated entries from the current stream position,
                // which is right after the count read above.
                document.ReadTextInfo(textInfo);

                R = viewData.attrInfo[attr]; // 属性情報配列から、該当属性情報をRに代入する
                rect = cd.end; // エンド情報からRect情報を取得する

                // 選択範囲内で中央揃えの場合、右隣の同じ配置の空セル分広げる
                if (R.alc == 6 && textInfo[0].text.Length != 0)
                {
                  // For alc 6 the rectangle's right edge grows over each following cell on the
                  // same row, in consecutive columns, that has no option data and also uses alc 6.
                  // The walk stops at the first cell that fails any of these tests.
                  int c = cd.start.X + 1;
                  CellAttrInfo aR = new CellAttrInfo();

                  int cdx = 0;
                  int a = i + 1;
 
                  while (a < viewData.dataCount)
                  {
                    CellData next = viewData.cellData[a];

                    // 同じ行の隣のセルでない場合
                    if (cd.start.Y != next.start.Y || c != next.start.X)
                    {
                      break;
                    }

                    // 該当するセルの属性情報のインデックス値を取得する
                    document.Seek(next.pos, SeekOrigin.Begin);
                    document.Read(ref cdx);
                    document.Read(ref cells);

                    // オプションデータがある場合はループを抜ける
                    if (cells >= 1)
                    {
                      break;
                    }

                    // 属性情報配列から、該当属性情報をaRに代入する
                    aR = viewData.attrInfo[cdx];

                    if (aR.alc != 6)
                    {
                      break;
                    }

                    // 描画幅を広げる
                    rect.Width += viewData.cellWidth[c];

                    a++; // 次のセルデータへ
                    c++; // 次のセルをトレースする変数を加算する
                  }
               }
                // By default the text may spill from the left margin to 1048576 pixels right of
                // it, and keeps the cell's top and bottom.
                drawRect.X = viewData.marginArea.X + viewData.offset.X;
                drawRect.Width = drawRect.X + 1048576;
                drawRect.Y = rect.Y;
                drawRect.Height = rect.Height;

                // X
                switch (R.alcO)
                {
                  // alcO overrides trot: 1 gives 255, 2 gives 90 and 3 gives 180; other values
                  // keep the attribute's rotation.
                  case 1: // 縦書き
                    R.trot = 255;
                    break;

                  case 2: // 90
                    R.trot = 90;
                    break;

                  case 3:
                    R.trot = 180; // -90
                    break;


                  default:
                    break;
                }
                if (R.alc == 8)
                {
                  // alc 8 is drawn as alc 7.
                  R.alc = 7;
                }

                if (R.trot == 255 || R.trot == 0)
                {
                  // For trot 0 or 255, the spill area is limited by the next cell on the row that
                  // has option data: its first column becomes the right limit. If none is found,
                  // width stays past the page's last column and the right edge stays open. This
                  // walk and the one below rely on cellData being grouped by row, since both stop
                  // at the first row change.
                  if (i + 1 < viewData.dataCount)
                  {
                    if (cd.start.Y == viewData.cellData[i + 1].start.Y)
                    {
											width = pageRect.Width + 1;

                      for (j = i + 1; j < viewData.dataCount; j++)
                      {
                        CellData nextCell = viewData.cellData[j];
                        if (cd.start.Y != nextCell.start.Y)
                        {
                          break;
                        }

                        // The option data count sits 4 bytes after the start of the record, right
                        // after the attribute index.
                        document.Seek(nextCell.pos + 4, SeekOrigin.Begin);
                        document.Read(ref cells);
                        if (cells >= 1)
                        {
                          width = nextCell.start.X;
                          break;
                        }
                      }

                      if (width <= pageRect.Width)
                      {
                        // The right limit is the left margin plus the centring offset plus the
                        // columns from the page's first column up to, but not including, that
                        // cell.
                        drawRect.Width = viewData.marginArea.X + viewData.offset.X;

                        for (j = pageRect.X; j < width; j++)
                        {
                          drawRect.Width += viewData.cellWidth[j];
                        }
                      }
                    }
                  }
                }

                if (R.trot == 255 || R.trot == 0)
                {
                  if (i > 0)
                  {
                    if (cd.start.Y == viewData.cellData[i - 1].start.Y)
                    {
											// In the same way, the previous cell on the row with
											// option data sets the left limit just after its last
											// column. When none is found the loop adds nothing and
											// the limit is the left margin edge.
											width = pageRect.X - 1;

                      for (j = i - 1; j >= 0; j--)
                      {
                        CellData prevCell = viewData.cellData[j];
                        if (cd.start.Y != prevCell.start.Y)
                        {
                          break;
                        }

                        document.Seek(prevCell.pos + 4, SeekOrigin.Begin);
                        document.Read(ref cells);
                        if (cells >= 1)
                        {
                          width = prevCell.start.Width;
                          break;
                        }
                      }

                      drawRect.X = viewData.marginArea.X + viewData.offset.X;

                      for (j = pageRect.X; j <= width; j++)
                      {
                        drawRect.X += viewData.cellWidth[j];
                      }
                    }
                  }
                }

                // 結合セルの時か、左右揃え・均等割付の時か、上下配置の時か、折り返し
                if (viewData.cellData[i].start.X != viewData.cellData[i].start.Width ||
                    viewData.cellData[i].start.Y != viewData.cellData[i].start.Height ||
                    R.alc == 5 || R.alc == 7 ||
                    (R.alc != 6 && (R.alcV == 3 || R.alcV == 4 || R.fWrap != 0)))
                {
                  // エンド情報からRect情報を取得する
                  drawRect.X = viewData.cellData[i].end.X;
                  drawRect.Width = viewData.cellData[i].end.Width;
                  drawRect.Y = viewData.cellData[i].end.Y;
                  drawRect.Height = viewData.cellData[i].end.Height;
                }

                // 用紙の右マージンを超えないようにする
                int drawRectWidth = viewData.paperWidth - viewData.marginArea.Width;
                if (drawRect.Width > drawRectWidth)
                {
                  drawRect.Width = drawRectWidth;
                }

                // CL keeps the unzoomed cell rectangle and CL2 the zoomed one; TextOut gets both,
                // along with the zoomed spill rectangle.
                CL = rect; // 拡大前のRect情報を保持する


                // カレントのRectの拡大率/縮小率を考慮する
                Rectangle CL2 = new Rectangle(
                  rect.X * zoom / 100, rect.Y * zoom / 100,
                  rect.Width * zoom / 100, rect.Height * zoom / 100);

                // ドローBoundsの拡大率/縮小率を考慮する
                drawRect = new Rectangle(
                  drawRect.X * zoom / 100, drawRect.Y * zoom / 100,
                  drawRect.Width * zoom / 100, drawRect.Height * zoom / 100);

                // A right edge above 32767 is replaced by X + 32767.
                if (drawRect.Width > 32767)
                {
                  drawRect.Width = drawRect.X + 32767;
                }

            // The character width is read from draw once per call and reused for every cell.
            if (!calcACharWidth)
            {
              charWidthZoomV = draw.CharWidth;
              calcACharWidth = true;
            }

            // Both rectangles are inset horizontally by a Tools.Round9 value from the character
            // width and vertically by one from 3 * dpiY. CL uses the sheet scale and CL2 uses the
            // combined zoomV.
            CL.X += Tools.Round9((double)(charWidthZoomV * viewData.scale / 100), 3d);
            CL.Width -= Tools.Round9((double)(charWidthZoomV * viewData.scale / 100), 3d);
            CL.Y += Tools.Round9((double)(3 * dpiY * viewData.scale / 100), 300d);
            CL.Height -= Tools.Round9((double)(3 * dpiY * viewData.scale / 100), 300d);

            CL2.X += Tools.Round9((double)(charWidthZoomV * zoomV / 100), 3d);
            CL2.Width -= Tools.Round9((double)(charWidthZoomV * zoomV / 100), 3d);
            CL2.Y += Tools.Round9((double)(3 * dpiY * zoomV / 100), 300d);
            CL2.Height -= Tools.Round9((double)(3 * dpiY * zoomV / 100), 300d);

                Rectangle cdx2 = new Rectangle(drawRect.X, drawRect.Y, drawRect.Width - drawRect.X, drawRect.Height - drawRect.Y);
						    // Rotated text is always drawn; other text only when its spill
						    // rectangle meets rcPaint.
						    if (R.trot != 0 || rcPaint.IntersectsWith(cdx2))
						    {
                  // テキストの描画
                  draw.TextOut(
                    textInfo,
                    textinfocnt,
                    CL,
                    CL2,
                    (int)R.trot,
                    (int)R.alcV,
                    (int)R.fWrap,
                    (int)R.alc,
                    (int)R.fShrinkToFit,
                    (int)R.cIndent,
                    drawRect,
                    0,
                    false,
				    isMetaDraw
                  );
                }
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Draws the shapes, OLE images, pictures and shape text anchored to cells on the page. It
    /// returns at once while printing with reCalc still set, so shapes are drawn only after
    /// CalcRect has run.
    /// </summary>
    void DrawShape( ViewGraphics g, ViewData viewData, Rectangle rcPaint)
    {
      // ドキュメントチェック
      if (document == null || !document.IsValid)
      {
        return;
      }

			if (isPrinting && reCalc) 
			{
				return;
			}

      int i;
      int j;

      Rectangle rect = new Rectangle( 0, 0, 0, 0);
      Rectangle CL;

      int cx;
      int cy;

      ViewGraphics saveDrawGraphics = draw.ViewGraphics; // ビューグラフィックスのインスタンスを保存する

 			int pg = nowPage < viewData.pageRect.Count ? nowPage : viewData.pageRect.Count - 1;
 			if (pg < 0)
 			{
 				pg = 0;
 			}

      int shapeCount = viewData.shapeCount;

      // 図形数ループする
      for (i = 0; i < shapeCount; i++)
      {
        // shapeCount may be larger than the shapeInfo list, so the loop stops at the end of the
        // list.
        if( viewData.shapeInfo.Count == i)
        {
          break;
        }

        Rectangle bound = viewData.shapeInfo[i].rect;

        Rectangle pageRect = viewData.pageRect[pg];

        // A shape's anchors may run either way, so Min and Max order the columns and rows before
        // the inclusive overlap test.
        if (Math.Max(bound.X, bound.Width) >= pageRect.X &&
          Math.Min(bound.X, bound.Width) <= pageRect.Width &&
          Math.Max(bound.Y, bound.Height) >= pageRect.Y &&
          Math.Min(bound.Y, bound.Height) <= pageRect.Height)
        {
          // 開始ポジションを計算する
          cx = viewData.marginArea.X + viewData.offset.X;
          cy = viewData.marginArea.Y + viewData.offset.Y;
          // The start corner is placed the same way as a cell in CalcRect2: from the margin and
          // offset, by the columns and rows between the page start and the anchor start.
          for (j = bound.X; j < pageRect.X; j++)
          {
            cx -= viewData.cellWidth[j];
          }
          for (j = pageRect.X; j < bound.X; j++)
          {
            cx += viewData.cellWidth[j];
          }

          for (j = bound.Y; j < pageRect.Y; j++)
          {
            cy -= viewData.cellHeight[j];
          }
          for (j = pageRect.Y; j < bound.Y; j++)
          {
            cy += viewData.cellHeight[j];
          }

          // Width and Height hold the end corner. A reversed anchor subtracts the spanned sizes,
          // so the end may lie left of or above the start.
          rect = new Rectangle(cx, cy, cx, cy);

          if (bound.X < bound.Width)
          {
            // 終了ポジションを計算する
            for (j = bound.X; j < bound.Width; j++)
            {
              rect.Width += viewData.cellWidth[j];
            }
          }
          else
          {
            // 終了ポジションを計算する
            for (j = bound.Width; j < bound.X; j++)
            {
              rect.Width -= viewData.cellWidth[j];
            }
          }

          if (bound.Y < bound.Height)
          {
            // 終了ポジションを計算する
            for (j = bound.Y; j < bound.Height; j++)
            {
              rect.Height += viewData.cellHeight[j];
            }
          }
          else
          {
            // 終了ポジションを計算する
            for (j = bound.Height; j < bound.Y; j++)
            {
              rect.Height -= viewData.cellHeight[j];
            }
          }

          Rectangle n = viewData.shapeInfo[i].rectRelative;

          int defPointX;
          int defPointX4;

          Rectangle dd;

			    if (document.ExcelFileType == ExcelFileType.Excel97) // Excel97の場合
			    {
            // Inside their anchor cells, Excel 97 offsets are fractions of the cell: n.X / 1024 of
            // the width and n.Y / 255 of the height.
            rect.X += viewData.cellWidth[bound.X] * n.X / 1024;
            rect.Width += viewData.cellWidth[bound.Width] * n.Width / 1024;
            rect.Y += viewData.cellHeight[bound.Y] * n.Y / 255;
            rect.Height += viewData.cellHeight[bound.Height] * n.Height / 255;
			    }
			    else // Excel2007の場合
			    {
            //ポイント計算
            defPointX = (int)((viewData.defFontPoint * 96 / 72) + 0.5);
            defPointX4 = (int)((defPointX / 2d) + 0.5);

            // For other files, horizontal offsets are scaled by half the default font size in
            // pixels at dpiX over the same value at 96 dpi. For 11 points, defPointX4 = (int)(7.5
            // + 0.5) = 8 and defPointY4 = (int)(73.5 + 0.5) = 74 at 960 dpi, so n.X becomes n.X *
            // 74 / 8. Vertical offsets are scaled by dpiX / 96 and then by heightRatio, and both
            // are finally scaled by the sheet scale.
            defPointX = (int)((viewData.defFontPoint * dpiX / 72) + 0.5);
            int defPointY4 = (int)((defPointX / 2d) + 0.5);

            dd = new Rectangle(
              n.X > 0 ? (n.X * defPointY4 / defPointX4) : 0,
              (n.Y > 0) ? (int)(n.Y * dpiX / 96 * heightRatio) : 0,
              n.Width > 0 ? (n.Width * defPointY4 / defPointX4) : 0,
              (n.Height > 0) ? (int)(n.Height * dpiX / 96 * heightRatio) : 0);

						rect.X += dd.X * viewData.scale / 100;
						rect.Width += dd.Width * viewData.scale / 100;
						rect.Y += dd.Y * viewData.scale / 100;
						rect.Height += dd.Height * viewData.scale / 100;
			    }


          // 初期化する
          CL = rect;
          rect = new Rectangle(rect.X * zoom / 100, rect.Y * zoom / 100, rect.Width * zoom / 100, rect.Height * zoom / 100);

          ShapeInfo SL = viewData.shapeInfo[i];

          // A shape of type 1 with zero line width is skipped entirely, including its text.
          if (SL.shapeType != 1 || SL.shapeLine.width != 0)
          {
            if (SL.shapeObject.oleImage != null)
            {
              // An OLE object has its shape drawn first and then its image, over a rectangle made
              // from the edges plus one pixel. Graphics mode 0 draws the metafile directly; other
              // modes get it converted to bitmap bytes at the target size.
              draw.DrawShape(g, rect, SL, false);
              Rectangle wdrawRect = new Rectangle(rect.X, rect.Y, 
                rect.Width - rect.X + 1, rect.Height - rect.Y + 1);

              if (g.GraphicsMode == 0)
              {
                g.DrawImage(SL.shapeObject.oleImage, typeof(Metafile), wdrawRect);
              }
              else
              {
                byte[] b = ViewGraphics.ResizeEmfToBmpBinary(SL.shapeObject.oleImage, wdrawRect.Width, wdrawRect.Height);
                g.DrawImage(b, typeof(Bitmap), wdrawRect);
              }
            }
            else if (SL.image != null)
            {
              Rectangle wdrawRect = new Rectangle(rect.X, rect.Y, 
                rect.Width - rect.X + 1, rect.Height - rect.Y + 1);
                g.DrawImage(SL.image, SL.imageType, wdrawRect);
            }
            else
            {
              // 図形描画
              draw.DrawShape(g, rect, SL, false);
            }

            // A text position of -1 means the shape has no text.
            if ((int)viewData.shapeInfo[i].shapeText.pos != -1)
            {
              ShapeText ST = viewData.shapeInfo[i].shapeText;

              Rectangle CL2 = new Rectangle(CL.X * zoom / 100, CL.Y * zoom / 100, CL.Width * zoom / 100, CL.Height * zoom / 100);

              byte alcH = (byte)ST.alcH;
              // The alignment decides which margins get 5: alcH 0 or 1 sets the right margin and 3
              // the left; alcV 0 sets the bottom and 2 the top. Margins convert by dpi / 254, so 5
              // gives 18 pixels at 960 dpi.
              switch (alcH)
              {
                case 0:
                case 1:
                  ST.margin.Width = 5;
                  break;
                case 3:
                  ST.margin.X = 5;
                  break;
              }
              switch (ST.alcV)
              {
                case 0:
                  ST.margin.Height = 5;
                  break;
                case 2:
                  ST.margin.Y = 5;
                  break;
              }

              CL = new Rectangle(
                CL.X + (ST.margin.X * dpiX / 254),
                CL.Y + (ST.margin.Y * dpiY / 254),
                CL.Width - (ST.margin.Width * dpiX / 254),
                CL.Height - (ST.margin.Height * dpiY / 254));

              rect = new Rectangle(CL.X * zoom / 100, CL.Y * zoom / 100, CL.Width * zoom / 100, CL.Height * zoom / 100);

              // Shape text is read from the document at its own stream position, then drawn with
              // wrapping on and the unmargined zoomed rectangle as its spill area.
              document.Seek(ST.pos, SeekOrigin.Begin);

              int textinfocnt = document.GetTextInfoCount(); // ポインタの位置から区間の数までポインタのみ移動
              TextInfo[] textInfo = new TextInfo[textinfocnt]; // 区間数分のtextinfoを作る

              for (j = 0; j < textinfocnt; j++)
              {
                textInfo[j] = new TextInfo();
              }

              document.ReadTextInfo(textInfo);

              // テキストの描画
              draw.TextOut(
                textInfo,
                textinfocnt,
                CL,
                rect,
                (int)ST.alcO97,
                (int)ST.alcV,
                1,
                (int)ST.alcH,
                0 ,0,
                CL2,
                0,
                false);
            }
          }
        }
      }

      // draw's graphics are put back to what they were on entry.
      draw.ViewGraphics = saveDrawGraphics;
    }

		/// <summary>
		/// Draws the canvas images that belong to this sheet and whose anchor cell lies on the
		/// page. Offsets and sizes are in 96-dpi pixels and are converted by dpi / 96, so an image
		/// 100 pixels wide is 1000 pixels at 960 dpi before zoom.
		/// </summary>
		void DrawCanvasImage(ViewGraphics g, ViewData viewData, Rectangle rcPaint)
		{
			// ドキュメントチェック
			if (document == null || !document.IsValid)
			{
				return;
			}

			// As with shapes, canvas images wait while printing until CalcRect has cleared reCalc.
			if (isPrinting && reCalc)
			{
				return;
			}

			if (canvasImages == null || canvasImages.Count == 0)
			{
				return;
			}

			int i;

			Rectangle rect;

			int cx;
			int cy;

			ViewGraphics saveDrawGraphics = draw.ViewGraphics; // ビューグラフィックスのインスタンスを保存する

			int pg = nowPage < viewData.pageRect.Count ? nowPage : viewData.pageRect.Count - 1;
			if (pg < 0)
			{
				pg = 0;
			}

			foreach (CanvasImage canvasImage in canvasImages)
			{
				// シートのチェック
				if (viewData.sheetNo != canvasImage.sheetNo)
				{
					continue;
				}

				// A canvas image anchors to one cell, so its bound covers a single column and a
				// single row.
				Rectangle bound = new Rectangle(canvasImage.x, canvasImage.y, canvasImage.x, canvasImage.y);

				Rectangle pageRect = viewData.pageRect[pg];

				if (Math.Max(bound.X, bound.Width) >= pageRect.X &&
					Math.Min(bound.X, bound.Width) <= pageRect.Width &&
					Math.Max(bound.Y, bound.Height) >= pageRect.Y &&
					Math.Min(bound.Y, bound.Height) <= pageRect.Height)
				{
					// 開始ポジションを計算する
					cx = viewData.marginArea.X + viewData.offset.X
						+ (int)(canvasImage.offsetX * dpiX / 96d);
					cy = viewData.marginArea.Y + viewData.offset.Y
						+ (int)(canvasImage.offsetY * dpiY / 96d);
					for (i = bound.X; i < pageRect.X; i++)
					{
						cx -= viewData.cellWidth[i];
					}
					for (i = pageRect.X; i < bound.X; i++)
					{
						cx += viewData.cellWidth[i];
					}

					for (i = bound.Y; i < pageRect.Y; i++)
					{
						cy -= viewData.cellHeight[i];
					}
					for (i = pageRect.Y; i < bound.Y; i++)
					{
						cy += viewData.cellHeight[i];
					}

					// Unlike the cell rectangles, this one holds a true width and height.
					rect = new Rectangle(cx, cy, (int)(canvasImage.width * dpiX / 96d), (int)(canvasImage.height * dpiY / 96d));

					rect = new Rectangle(rect.X * zoom / 100, rect.Y * zoom / 100, rect.Width * zoom / 100, rect.Height * zoom / 100);

					if (canvasImage.imageBinary != null)
					{
						g.DrawImage(canvasImage.imageBinary, canvasImage.imageType, rect);
					}
				}
			}

			draw.ViewGraphics = saveDrawGraphics;
		}

		/// <summary>ヘッダ／フッタを描画</summary>
		void DrawHeaderFooter(ViewData viewData, Rectangle rcPaint,
			int current, int all)
		{
			// 水平マージン
			int margin = 180 * dpiX / 254;
			// The header area is in edge form: a horizontal margin of 180 * dpiX / 254 (680 at 960
			// dpi) on each side, the top at headerMargin, and the bottom at the paper height minus
			// the top margin.
			Rectangle	headerRect =
				new Rectangle(
				margin,
				viewData.headerMargin,
				viewData.paperWidth - margin,
				viewData.paperHeight - viewData.marginArea.Y);

			// The zoomed copy scales each edge by the view zoom percent.
			Rectangle headerRectZoom =
				new Rectangle(
				(int)(margin * zoom / 100),
				(int)(viewData.headerMargin * zoom / 100),
				viewData.paperWidth * zoom / 100 - (int)(margin * zoom / 100),
				(viewData.paperHeight - viewData.marginArea.Y) * zoom / 100);

			// 印刷中は印刷不可領域分ずらす
			if (isPrinting)
			{
				// While printing, the header is shifted by the non-printable offset, and the same
				// unzoomed rectangle is used as the zoomed one.
				headerRect.X -= invalidArea.X;
				headerRect.Y -= invalidArea.Y;
				headerRect.Width -= invalidArea.X;
				headerRect.Height -= invalidArea.Y;

				headerRectZoom = headerRect;
			}

			// Each of the three sections is formatted on its own with the page numbers and the
			// sheet name, drawn with horizontal alignment 1, 2 or 3 and vertical alignment 0, and
			// then cleared.
			if (rcPaint.IntersectsWith(headerRectZoom))
			{
				TextInfo[] headerStringTextInfo;

				// ヘッダ左
				headerStringTextInfo = Format.FormatHeaderFooterString(
					viewData.headerString,
					0,	// ヘッダ左
					current,
					all,
					viewData.sheetName);

				if (headerStringTextInfo != null)
				{
					draw.TextOut(
						headerStringTextInfo,
						headerStringTextInfo.Length,
						headerRect,
						headerRectZoom,
						0,
						0,
						0,
						1,
						0,
						0,
						headerRectZoom,
						0,
						true);
					Array.Clear(headerStringTextInfo, 0, headerStringTextInfo.Length);
				}

				// ヘッダ中
				headerStringTextInfo = Format.FormatHeaderFooterString(
					viewData.headerString,
					1,	// ヘッダ中
					current,
					all,
					viewData.sheetName);

				if (headerStringTextInfo != null)
				{
					draw.TextOut(
						headerStringTextInfo,
						headerStringTextInfo.Length,
						headerRect,
						headerRectZoom,
						0,
						0,
						0,
						2,
						0,
						0,
						headerRectZoom,
						0,
						true);
					Array.Clear(headerStringTextInfo, 0, headerStringTextInfo.Length);
				}

				// ヘッダ右
				headerStringTextInfo = Format.FormatHeaderFooterString(
					viewData.headerString,
					2,
					current,
					all,
					viewData.sheetName);

				if (headerStringTextInfo != null)
				{
					draw.TextOut(
						headerStringTextInfo,
						headerStringTextInfo.Length,
						headerRect,
						headerRectZoom,
						0,
						0,
						0,
						3,
						0,
						0,
						headerRectZoom,
						0,
						true);
					Array.Clear(headerStringTextInfo, 0, headerStringTextInfo.Length);
				}
			}

			// 水平マージン
			margin = 180 * dpiX / 254;
			// The footer area is in edge form, from the top margin down to the paper height minus
			// footerMargin. Its sections pass 2 for vertical alignment where the header passes 0.
			Rectangle footerRect =
				new Rectangle(
				margin,
				viewData.marginArea.Y,
				viewData.paperWidth - margin,
				viewData.paperHeight - viewData.footerMargin);

			Rectangle footerRectZoom =
				new Rectangle(
				margin * zoom / 100,
				viewData.marginArea.Y * zoom / 100,
				viewData.paperWidth * zoom / 100 - margin * zoom / 100,
				(viewData.paperHeight - viewData.footerMargin) * zoom / 100);

			// 印刷中は印刷不可領域分ずらす
			if (isPrinting)
			{
				footerRect.X -= invalidArea.X;
				footerRect.Y -= invalidArea.Y;
				footerRect.Width -= invalidArea.X;
				footerRect.Height -= invalidArea.Y;

				footerRectZoom = footerRect;
			}

			if (rcPaint.IntersectsWith(footerRectZoom))
			{
				TextInfo[] footerStringTextInfo;

				// フッタ左
				footerStringTextInfo = Format.FormatHeaderFooterString(
					viewData.footerString,
					0,	// フッタ左
					current,
					all,
					viewData.sheetName);

				if (footerStringTextInfo != null)
				{
					draw.TextOut(
						footerStringTextInfo,
						footerStringTextInfo.Length,
						footerRect,
						footerRectZoom,
						0,
						2,
						0,
						1,
						0,
						0,
						footerRectZoom,
						0,
						true);
					Array.Clear(footerStringTextInfo, 0, footerStringTextInfo.Length);
				}

				// フッタ中
				footerStringTextInfo = Format.FormatHeaderFooterString(
					viewData.footerString,
					1,	// フッタ中
					current,
					all,
					viewData.sheetName);

				if (footerStringTextInfo != null)
				{
					draw.TextOut(
						footerStringTextInfo,
						footerStringTextInfo.Length,
						footerRect,
						footerRectZoom,
						0,
						2,
						0,
						2,
						0,
						0,
						footerRectZoom,
						0,
						true);
					Array.Clear(footerStringTextInfo, 0, footerStringTextInfo.Length);
				}

				// フッタ右
				footerStringTextInfo = Format.FormatHeaderFooterString(
					viewData.footerString,
					2,
					current,
					all,
					viewData.sheetName);

				if (footerStringTextInfo != null)
				{
					draw.TextOut(
						footerStringTextInfo,
						footerStringTextInfo.Length,
						footerRect,
						footerRectZoom,
						0,
						2,
						0,
						3,
						0,
						0,
						footerRectZoom,
						0,
						true);
					Array.Clear(footerStringTextInfo, 0, footerStringTextInfo.Length);
				}
			}
		}

    IntPtr CreateEnhMetafile()
    {
      Rectangle  dcRect = new Rectangle( 0, 0, 0, 0);
      // Creates an enhanced metafile device context with no reference device, file name, bounds or
      // description.
      return CreateEnhMetaFile((IntPtr)0, null, (IntPtr)0, null);
    }

    /// <summary>
    /// Any metafile held before is disposed. The new handle is owned by the Henhmetafile field, and
    /// the returned Metafile is built with deleteEmf false, so it does not free that handle.
    /// </summary>
    Metafile CloseEnhMetafile( IntPtr hDC)
    {
      DeleteEnhMetafile();
      metafile = new Henhmetafile(CloseEnhMetaFile(hDC));
			return new Metafile(metafile.HENHMETAFILE, false);
    }

    void DeleteEnhMetafile()
    {
      if (metafile != null)
      {
        metafile.Dispose();
      }
    }

		/// <summary>
		/// Writes every page of the sheet at index page into the PDF, numbering them from now, and
		/// returns the next number. Zoom is forced to 100 and nowPage and allPage are repointed for
		/// the loop, then restored. Empty or hidden sheets still step nowPage but create no PDF
		/// page, and a stop request from the event ends the loop before now is increased.
		/// </summary>
		int SavePage( Graphics graphics,
			JalvoRia.PDF.Document pdfDocument, int page, int now, int max,
			JalvoRia.PDF.Writer pdfWriter, ref bool stop )
		{
			saveZoom = zoom;
			zoom = 100;



			ViewData viewData = document.ViewData[page];
			draw.PageZoom = 96d * viewData.scale / 100d;
			draw.Zoom = zoom * viewData.scale / 100;

			int nowPageSave = nowPage;
			int allPageSave = allPage;

			// nowPage selects which page rectangle the drawing methods use, so stepping it once
			// per pass makes each PDF page show one page of the sheet.
			nowPage = 0;
			allPage = max;

			int i;
			for (i = 0; i < viewData.pageRectCount; i++)
			{
				if (viewData.dataCount == 0 && viewData.shapeCount == 0)
				{
					nowPage++;
					continue;
				}
				if (viewData.isVisible == false)
				{
					nowPage++;
					continue;
				}

				// PDFのページを作成
				PageObject pdfPage = pdfDocument.Pages.CreatePage();

				// PDF page sizes are in points, 72 per inch, converted from 1/254-inch units;
				// orientation 0 exchanges the sides, as MakeItem does for paperWidth.
				if (viewData.orientation == 0)
				{
				  pdfPage.PaperSize = new SizeF(
					viewData.paperInfo.Height * 72f / 254f,
					viewData.paperInfo.Width * 72f / 254f);
				}
				else
				{
				  pdfPage.PaperSize = new SizeF(
					viewData.paperInfo.Width * 72f / 254f,
					viewData.paperInfo.Height * 72f / 254f);
				}

				// PDFのページにグラフィックを作成
				JalvoRia.PDF.Drawing.Graphics pdfGraphics = pdfPage.GetGraphics();

			  pdfGraphics.IsReplaceYenSign	= document.PDFIsReplaceYenSign;
			  pdfGraphics.IsRegacyFontStyle	= document.PDFIsRegacyFontStyle;

				// 描画単位を「ピクセル」に
			  pdfGraphics.PageUnit = GraphicsUnit.Pixel;

				// The PDF graphics get the drawing dpi, and pattern images use the document's
				// pattern quality as their dpi.
				pdfGraphics.Dpi = (short)dpiX;
				pdfGraphics.PatternDpi = (short)document.PDFPatternQuality;


				// PDF用のグラフィックス
			  ViewGraphics dg = new ViewGraphics(graphics, pdfGraphics, pdfDocument, 1);
				dg.ImageType = document.PDFImageType;

				// 印刷用ヘッダフッタの取得
			  Rectangle rc2 = new Rectangle(
				(viewData.marginArea.X * zoom / 100),
				(viewData.marginArea.Y * zoom / 100),
				((viewData.paperWidth - viewData.marginArea.Width) * zoom / 100),
				((viewData.paperHeight - viewData.marginArea.Height) * zoom / 100));

			  // 各種設定
			  draw.ViewGraphics = dg;
			  draw.SetDpi(dpiX, dpiY);

			  // ヘッダ／フッタ
			  DrawHeaderFooter(viewData, rc2, now, max);

			  // 描画処理
			  OnDraw(dg, viewData, rc2, true);

				// reCalc is set after each page so the next page's cell positions are computed
				// again, since CalcRect2 positions only the cells on the selected page.
				reCalc = true;

				// 途中保存イベントハンドラ
				PDFPageSavedEventArgs e = new PDFPageSavedEventArgs( now, max);
				// The handler gets this page's number and the total and may set Stop; stopping
				// leaves now at the page just written.
				OnPDFPageSaved( e);
				// 中断
				if (e.Stop)
				{
					stop = true;
					break;
				}

				nowPage++;
				// After the 99th page now reaches 100, so the writer is flushed and a garbage
				// collection forced after pages 99, 199, 299 and so on.
				now++;

				// 途中保存
				if (now % 100 == 0)
				{
					// 出力して、バッファーをクリア
					pdfWriter.Flush();

					// ガベージコレクションを実行
					GC.Collect();
				}

				System.Threading.Thread.Sleep(1);
			}

			nowPage = nowPageSave;
			allPage = allPageSave;

			zoom = saveZoom;

			// draw's zoom values are set again from the restored view zoom and this sheet's scale.
			draw.PageZoom = 96d * viewData.scale / 100d;
			draw.Zoom = zoom * viewData.scale / 100;

			return (now);
		}

    /// <summary>
    /// Adds one empty page sized from the first sheet's original paper size, with orientation 0
    /// exchanging the sides; nothing is drawn on it.
    /// </summary>
    void SaveBlankPage(
      JalvoRia.PDF.Document pdfDocument,
      JalvoRia.PDF.Writer pdfWriter
    )
    {
      // 先頭シートの設定を取得
      ViewData viewData = document.ViewData[0];

      // PDFのページを作成
      PageObject pdfPage = pdfDocument.Pages.CreatePage();
      if (viewData.orientation == 0)
      {
        pdfPage.PaperSize = new SizeF(
          viewData.paperHeightOrg * 72f / 254f,
          viewData.paperWidthOrg * 72f / 254f);
      }
      else
      {
        pdfPage.PaperSize = new SizeF(
          viewData.paperWidthOrg * 72f / 254f,
          viewData.paperHeightOrg * 72f / 254f);
      }
    }
  }
}

// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): a page's drawing surface, drawing System.Drawing-style calls with PDFsharp.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Text.RegularExpressions;
using JalvoRia.PDF.Objects;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace JalvoRia.PDF.Drawing
{
	/// <summary>
	/// Draws on one PDF page as System.Drawing.Graphics draws on a device: coordinates are in
	/// PageUnit (for GraphicsUnit.Pixel, dots of Dpi per inch) from the page's top-left corner,
	/// y downwards, through the world Transform, inside the clip of SetClip. A brush other than
	/// a SolidBrush (hatch, texture, gradient) fills as a picture of PatternDpi dots per inch
	/// (96 while it is 0). Text takes the font's family as FontResolver finds it, embedded.
	/// </summary>
	public class Graphics
	{
		Document document;
		PdfPage page;
		XGraphics gfx;
		XGraphicsState state;
		System.Drawing.Drawing2D.Matrix world = new System.Drawing.Drawing2D.Matrix();
		// 描画単位の座標（変換後）のクリップ。すべての積がクリップ領域
		List<GraphicsPath> clip = new List<GraphicsPath>();
		GraphicsUnit pageUnit = GraphicsUnit.Pixel;
		short dpi = 96;
		short patternDpi;
		bool replaceYen;
		bool legacyFontStyle;
		Dictionary<string, XFont> fonts = new Dictionary<string, XFont>();

		static Graphics()
		{
			if (GlobalFontSettings.FontResolver == null)
			{
				GlobalFontSettings.FontResolver = new FontResolver();
			}
		}

		internal Graphics(Document document, PdfPage page)
		{
			this.document = document;
			this.page = page;
		}

		/// <summary>
		/// Draws a backslash as the yen sign in Japanese fonts (a family name that is not ASCII,
		/// or names Gothic, Mincho or Meiryo), as Japanese Windows fonts show it.
		/// </summary>
		public bool IsReplaceYenSign
		{
			set { replaceYen = value; }
		}

		/// <summary>
		/// Draws bold and italic as versions 5 and before did: from the regular face, thickened
		/// and slanted.
		/// </summary>
		public bool IsRegacyFontStyle
		{
			set { legacyFontStyle = value; }
		}

		public GraphicsUnit PageUnit
		{
			set { pageUnit = value; Reset(); }
		}

		/// <summary>Dots per inch of GraphicsUnit.Pixel.</summary>
		public short Dpi
		{
			set { dpi = value; Reset(); }
		}

		/// <summary>Dots per inch of the pictures that brushes other than SolidBrush fill with.</summary>
		public short PatternDpi
		{
			set { patternDpi = value; }
		}

		/// <summary>The world transform; the getter gives a copy.</summary>
		public Matrix Transform
		{
			get { return new Matrix(world); }
			set { world = value.TransformMatrix; Reset(); }
		}

		public void FillRectangle(Brush brush, RectangleF rect)
		{
			FillRectangle(brush, rect.X, rect.Y, rect.Width, rect.Height);
		}

		public void FillRectangle(Brush brush, float x, float y, float width, float height)
		{
			GraphicsPath path = new GraphicsPath();
			path.AddRectangle(new RectangleF(x, y, width, height));
			Fill(brush, path);
		}

		public void FillPolygon(Brush brush, Point[] points, FillMode fillMode = FillMode.Alternate)
		{
			FillPolygon(brush, Array.ConvertAll(points, p => (PointF)p), fillMode);
		}

		public void FillPolygon(Brush brush, PointF[] points, FillMode fillMode = FillMode.Alternate)
		{
			GraphicsPath path = new GraphicsPath(fillMode);
			path.AddPolygon(points);
			Fill(brush, path);
		}

		public void DrawLine(Pen pen, PointF pt1, PointF pt2)
		{
			DrawLine(pen, pt1.X, pt1.Y, pt2.X, pt2.Y);
		}

		public void DrawLine(Pen pen, float x1, float y1, float x2, float y2)
		{
			G().DrawLine(ToXPen(pen), x1, y1, x2, y2);
		}

		public void DrawRectangle(Pen pen, RectangleF rect)
		{
			DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
		}

		public void DrawRectangle(Pen pen, float x, float y, float width, float height)
		{
			G().DrawRectangle(ToXPen(pen), x, y, width, height);
		}

		public void DrawPolygon(Pen pen, Point[] points)
		{
			DrawPolygon(pen, Array.ConvertAll(points, p => (PointF)p));
		}

		public void DrawPolygon(Pen pen, PointF[] points)
		{
			G().DrawPolygon(ToXPen(pen), Array.ConvertAll(points, p => new XPoint(p.X, p.Y)));
		}

		/// <summary>
		/// Text with its top-left corner at point (placed by format's alignments around it): the
		/// baseline lies the font's cell ascent below the top, and lines follow at the font's
		/// line spacing, both as System.Drawing gives them for the font.
		/// </summary>
		public void DrawString(string s, Font font, Brush brush, PointF point, StringFormat format = null)
		{
			DrawText(s, font, brush, new RectangleF(point, SizeF.Empty), false, format);
		}

		public void DrawString(string s, Font font, Brush brush, float x, float y, StringFormat format = null)
		{
			DrawText(s, font, brush, new RectangleF(x, y, 0, 0), false, format);
		}

		/// <summary>
		/// Text laid out in the rectangle: wrapped to its width unless format has NoWrap,
		/// aligned by format's Alignment and LineAlignment, and clipped to it unless NoClip.
		/// </summary>
		public void DrawString(string s, Font font, Brush brush, RectangleF layout, StringFormat format = null)
		{
			DrawText(s, font, brush, layout, true, format);
		}

		/// <summary>
		/// Draws the picture stretched over the rectangle. The picture is the image object the
		/// document's resources gave for ib; a metafile is drawn as a bitmap of 300 dots per inch.
		/// </summary>
		public void DrawImage(ImageBinary ib, Rectangle rect)
		{
			Place(ib, rect);
		}

		/// <summary>Draws the picture at its own size (by its resolution) from point.</summary>
		public void DrawImage(ImageBinary ib, Point point)
		{
			Image image = ib.ReadImage();
			SizeF size = new SizeF((float)(image.Width / image.HorizontalResolution * 72 / UnitScale),
				(float)(image.Height / image.VerticalResolution * 72 / UnitScale));
			ib.CloseImage();
			Place(ib, new RectangleF(point, size));
		}

		/// <summary>Width of the text in the font, in page units.</summary>
		public float GetTextSize(string text, Font font)
		{
			return (float)Measure(Text(text, font), font, ToXFont(font));
		}

		public void SetClip(GraphicsPath path, CombineMode combineMode = CombineMode.Replace)
		{
			GraphicsPath device = (GraphicsPath)path.Clone();
			device.Transform(world);
			Clip(device, combineMode);
		}

		public void SetClip(RectangleF rect, CombineMode combineMode = CombineMode.Replace)
		{
			GraphicsPath path = new GraphicsPath();
			path.AddRectangle(rect);
			SetClip(path, combineMode);
		}

		public void SetClip(Region region, CombineMode combineMode)
		{
			Region device = region.Clone();
			device.Transform(world);
			Clip(Scans(device), combineMode);
		}

		public void MultiplyTransform(System.Drawing.Drawing2D.Matrix matrix, MatrixOrder order = MatrixOrder.Prepend)
		{
			world.Multiply(matrix, order);
			Reset();
		}

		public void RotateTransform(float angle, MatrixOrder order = MatrixOrder.Prepend)
		{
			world.Rotate(angle, order);
			Reset();
		}

		public void ScaleTransform(float sx, float sy, MatrixOrder order = MatrixOrder.Prepend)
		{
			world.Scale(sx, sy, order);
			Reset();
		}

		public void TranslateTransform(float dx, float dy, MatrixOrder order = MatrixOrder.Prepend)
		{
			world.Translate(dx, dy, order);
			Reset();
		}

		/// <summary>Ends the drawing; a later call starts it again on the same page.</summary>
		internal void Close()
		{
			Reset();
			if (gfx != null)
			{
				gfx.Dispose();
				gfx = null;
			}
		}

		/// <summary>Points per page unit.</summary>
		double UnitScale
		{
			get
			{
				switch (pageUnit)
				{
					case GraphicsUnit.Point: return 1;
					case GraphicsUnit.Inch: return 72;
					case GraphicsUnit.Millimeter: return 72 / 25.4;
					case GraphicsUnit.Document: return 72 / 300.0;
					default: return 72.0 / dpi;
				}
			}
		}

		/// <summary>The PDFsharp surface, set to the page unit, the clip and the world transform.</summary>
		XGraphics G()
		{
			if (gfx == null)
			{
				gfx = XGraphics.FromPdfPage(page);
			}
			if (state == null)
			{
				state = gfx.Save();
				gfx.ScaleTransform(UnitScale);
				foreach (GraphicsPath path in clip)
				{
					gfx.IntersectClip(ToXPath(path));
				}
				float[] e = world.Elements;
				gfx.MultiplyTransform(new XMatrix(e[0], e[1], e[2], e[3], e[4], e[5]));
			}
			return gfx;
		}

		/// <summary>Drops the surface's settings, so the next drawing sets them anew.</summary>
		void Reset()
		{
			if (state != null)
			{
				gfx.Restore(state);
				state = null;
			}
		}

		void Clip(GraphicsPath path, CombineMode mode)
		{
			if (mode == CombineMode.Replace)
			{
				clip.Clear();
			}
			if (mode == CombineMode.Replace || mode == CombineMode.Intersect)
			{
				clip.Add(path);
			}
			else
			{
				Region region = new Region();
				foreach (GraphicsPath p in clip)
				{
					region.Intersect(p);
				}
				if (mode == CombineMode.Union) region.Union(path);
				else if (mode == CombineMode.Xor) region.Xor(path);
				else if (mode == CombineMode.Exclude) region.Exclude(path);
				else region.Complement(path);
				clip.Clear();
				clip.Add(Scans(region));
			}
			Reset();
		}

		static GraphicsPath Scans(Region region)
		{
			GraphicsPath path = new GraphicsPath();
			path.AddRectangles(region.GetRegionScans(new System.Drawing.Drawing2D.Matrix()));
			return path;
		}

		static XGraphicsPath ToXPath(GraphicsPath path)
		{
			GraphicsPath flat = (GraphicsPath)path.Clone();
			flat.Flatten();
			XGraphicsPath x = new XGraphicsPath();
			x.FillMode = flat.FillMode == FillMode.Winding ? XFillMode.Winding : XFillMode.Alternate;
			if (flat.PointCount == 0)
			{
				return x;
			}
			PointF[] points = flat.PathPoints;
			byte[] types = flat.PathTypes;
			int start = 0;
			for (int i = 0; i < points.Length; i++)
			{
				if (i + 1 == points.Length || (types[i + 1] & 7) == 0)
				{
					if (i - start >= 2)
					{
						XPoint[] figure = new XPoint[i - start + 1];
						for (int j = start; j <= i; j++)
						{
							figure[j - start] = new XPoint(points[j].X, points[j].Y);
						}
						x.AddPolygon(figure);
					}
					start = i + 1;
				}
			}
			return x;
		}

		void Fill(Brush brush, GraphicsPath path)
		{
			SolidBrush solid = brush as SolidBrush;
			if (solid != null)
			{
				G().DrawPath(new XSolidBrush(ToXColor(solid.Color)), ToXPath(path));
				return;
			}
			// 塗りつぶしを PatternDpi の画像にして置く
			RectangleF bounds = path.GetBounds();
			double scale = (patternDpi > 0 ? patternDpi : 96) * UnitScale / 72;
			int width = (int)Math.Ceiling(bounds.Width * scale);
			int height = (int)Math.Ceiling(bounds.Height * scale);
			if (width <= 0 || height <= 0)
			{
				return;
			}
			MemoryStream ms = new MemoryStream();
			using (Bitmap bitmap = new Bitmap(width, height, PixelFormat.Format32bppArgb))
			{
				using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bitmap))
				{
					g.RenderingOrigin = new Point((int)Math.Round(-bounds.X * scale), (int)Math.Round(-bounds.Y * scale));
					System.Drawing.Drawing2D.Matrix toBitmap = new System.Drawing.Drawing2D.Matrix();
					toBitmap.Scale((float)scale, (float)scale);
					toBitmap.Translate(-bounds.X, -bounds.Y);
					if (brush is HatchBrush)
					{
						// libgdiplus は変換でハッチも縮めるので、ハッチはパスの方を画素に直す
						path = (GraphicsPath)path.Clone();
						path.Transform(toBitmap);
					}
					else
					{
						g.Transform = toBitmap;
					}
					g.FillPath(brush, path);
				}
				bitmap.Save(ms, ImageFormat.Png);
			}
			ms.Position = 0;
			XImage image = XImage.FromStream(ms);
			image.Interpolate = false;
			G().DrawImage(image, bounds.X, bounds.Y, width / scale, height / scale);
		}

		void Place(ImageBinary ib, RectangleF rect)
		{
			ImageObject io = ib.imageObject ?? document.Resources.GetImageObject(ib, false);
			double pixels = 300 / 72.0 * UnitScale;
			XImage image = io.GetXImage(ib, new Size((int)Math.Ceiling(rect.Width * pixels), (int)Math.Ceiling(rect.Height * pixels)));
			G().DrawImage(image, rect.X, rect.Y, rect.Width, rect.Height);
		}

		void DrawText(string s, Font font, Brush brush, RectangleF layout, bool inRect, StringFormat format)
		{
			if (string.IsNullOrEmpty(s))
			{
				return;
			}
			StringFormat f = format ?? StringFormat.GenericDefault;
			XFont xfont = ToXFont(font);
			s = Text(s, font);
			XGraphics g = G();
			// 行に分ける（矩形の幅で折り返す）
			List<string> lines = new List<string>();
			bool wrap = inRect && layout.Width > 0 && (f.FormatFlags & StringFormatFlags.NoWrap) == 0;
			foreach (string paragraph in s.Replace("\r\n", "\n").Split('\n'))
			{
				string rest = paragraph;
				while (wrap && rest.Length > 1 && Measure(rest, font, xfont) > layout.Width)
				{
					int n = rest.Length - 1;
					while (n > 1 && Measure(rest.Substring(0, n), font, xfont) > layout.Width)
					{
						n--;
					}
					int space = rest.LastIndexOf(' ', n - 1);
					if (space > 0)
					{
						n = space + 1;
					}
					lines.Add(rest.Substring(0, n).TrimEnd());
					rest = rest.Substring(n).TrimStart(' ');
				}
				lines.Add(rest);
			}
			// 行の高さと基準線は System.Drawing のフォントの値（呼び出し側の配置と同じ）
			FontFamily family = font.FontFamily;
			double em = family.GetEmHeight(font.Style);
			double height = xfont.Size * family.GetLineSpacing(font.Style) / em;
			double ascent = xfont.Size * family.GetCellAscent(font.Style) / em;
			double y = layout.Y + Offset(f.LineAlignment, layout.Height - lines.Count * height);
			XGraphicsState clipped = null;
			if (inRect && layout.Width > 0 && layout.Height > 0 && (f.FormatFlags & StringFormatFlags.NoClip) == 0)
			{
				clipped = g.Save();
				g.IntersectClip(new XRect(layout.X, layout.Y, layout.Width, layout.Height));
			}
			XBrush xbrush = new XSolidBrush(ToXColor(brush is SolidBrush ? ((SolidBrush)brush).Color : Color.Black));
			foreach (string line in lines)
			{
				double x = layout.X + (f.Alignment == StringAlignment.Near ? 0 : Offset(f.Alignment, layout.Width - Measure(line, font, xfont)));
				foreach (KeyValuePair<string, XFont> run in Runs(line, font, xfont))
				{
					g.DrawString(run.Key, run.Value, xbrush, x, y + ascent, XStringFormats.BaseLineLeft);
					x += g.MeasureString(run.Key, run.Value).Width;
				}
				y += height;
			}
			if (clipped != null)
			{
				g.Restore(clipped);
			}
		}

		static double Offset(StringAlignment alignment, double room)
		{
			return alignment == StringAlignment.Center ? room / 2 : alignment == StringAlignment.Far ? room : 0;
		}

		double Measure(string text, Font font, XFont xfont)
		{
			double width = 0;
			foreach (KeyValuePair<string, XFont> run in Runs(text, font, xfont))
			{
				width += G().MeasureString(run.Key, run.Value).Width;
			}
			return width;
		}

		/// <summary>
		/// The text cut into runs of one font: Japanese characters take a Japanese face when the
		/// font's own lacks them, and private-use characters the font's EUDC file from the
		/// document's EUDCFiles, when it has one.
		/// </summary>
		List<KeyValuePair<string, XFont>> Runs(string text, Font font, XFont xfont)
		{
			string file = null;
			if (document.EUDCFiles != null)
			{
				foreach (string[] eudc in document.EUDCFiles)
				{
					if (eudc[0] == FamilyName(font))
					{
						file = eudc[1];
						break;
					}
					if (string.IsNullOrEmpty(eudc[0]))
					{
						file = eudc[1];
					}
				}
			}
			int Kind(char c)
			{
				if (file != null && c >= '\uE000' && c <= '\uF8FF') return 2;
				return c >= '\u3000' && c <= '\u9FFF' || c >= '\uD800' && c <= '\uDFFF' || c >= '\uF900' && c <= '\uFAFF' || c >= '\uFF00' && c <= '\uFFEF' ? 1 : 0;
			}
			List<KeyValuePair<string, XFont>> runs = new List<KeyValuePair<string, XFont>>();
			int start = 0;
			for (int i = 1; i <= text.Length; i++)
			{
				if (i == text.Length || Kind(text[i]) != Kind(text[start]))
				{
					int kind = Kind(text[start]);
					XFont face = kind == 0 ? xfont : ToXFont(font, kind == 2 ? FontResolver.FileFace + file
						: FontResolver.Japanese + (legacyFontStyle ? FontResolver.Legacy : "") + FamilyName(font));
					runs.Add(new KeyValuePair<string, XFont>(text.Substring(start, i - start), face));
					start = i;
				}
			}
			return runs;
		}

		string Text(string s, Font font)
		{
			if (replaceYen && Regex.IsMatch(FamilyName(font), "[^\\x00-\\x7F]|gothic|mincho|meiryo", RegexOptions.IgnoreCase))
			{
				return s.Replace('\\', '\u00A5');
			}
			return s;
		}

		/// <summary>
		/// The PDFsharp font of the font's family (or of family) and size in page units. The fonts
		/// named in the resources' EmbedFonts are embedded whole, the others as subsets.
		/// </summary>
		XFont ToXFont(Font font, string family = null)
		{
			string name = family ?? (legacyFontStyle ? FontResolver.Legacy : "") + FamilyName(font);
			double size = font.Unit == GraphicsUnit.Pixel || font.Unit == GraphicsUnit.World ? font.Size : font.SizeInPoints / UnitScale;
			string key = name + "|" + size + "|" + (int)font.Style;
			XFont xfont;
			if (!fonts.TryGetValue(key, out xfont))
			{
				string[] whole = document.Resources.embedFonts;
				xfont = new XFont(name, size, (XFontStyleEx)font.Style, new XPdfFontOptions(PdfFontEncoding.Unicode,
					whole != null && Array.IndexOf(whole, FamilyName(font)) >= 0 ? PdfFontEmbedding.EmbedCompleteFontFile : PdfFontEmbedding.TryComputeSubset));
				fonts.Add(key, xfont);
			}
			return xfont;
		}

		/// <summary>The family the font was asked for, which System.Drawing may have replaced.</summary>
		static string FamilyName(Font font)
		{
			return font.OriginalFontName ?? font.Name;
		}

		static XColor ToXColor(Color color)
		{
			return XColor.FromArgb(color.A, color.R, color.G, color.B);
		}

		static XPen ToXPen(Pen pen)
		{
			XPen x = new XPen(ToXColor(pen.Color), pen.Width);
			x.DashStyle = (XDashStyle)pen.DashStyle;
			if (pen.DashStyle == DashStyle.Custom)
			{
				x.DashPattern = Array.ConvertAll(pen.DashPattern, d => (double)d);
			}
			x.LineCap = pen.StartCap == LineCap.Round ? XLineCap.Round : pen.StartCap == LineCap.Square ? XLineCap.Square : XLineCap.Flat;
			x.LineJoin = pen.LineJoin == LineJoin.Round ? XLineJoin.Round : pen.LineJoin == LineJoin.Bevel ? XLineJoin.Bevel : XLineJoin.Miter;
			return x;
		}
	}
}

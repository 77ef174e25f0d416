/*
 * Draws sheet content on a ViewGraphics: cell borders and fills, shape outlines, fills and
 * gradations, and formatted text. It also supplies geometry helpers (arcs, rounded rectangles,
 * offset polygons, EMU conversion) for the DrawShape instance it owns and calls. Callers set
 * ViewGraphics, SetDpi, Zoom, PageZoom, Offset and SetDefaultFont before drawing, because pixel
 * sizes derive from them. TextOut turns its runs into a character list with a parallel run index,
 * measures characters through a per-font cache, and breaks lines, with a second pass at a smaller
 * scale for shrink-to-fit. It then places the block by alignment and rotation, and DrawLines draws
 * the pieces. Fonts and character widths stay cached for the lifetime of the instance.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using JalvoRia.ExcelCreator;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 描画クラス
	/// </summary>
	/// <remarks>
	/// Coordinates are page pixels at the DPI given to SetDpi, already multiplied by the view zoom
	/// (the caller does that). A rectangle holds two corners: X,Y is the top left and Width,Height
	/// the right and bottom coordinates. Offset is added to every point drawn. Sizes that Draw
	/// derives itself (fonts, line widths, arrowheads) are scaled by Zoom, the view zoom times the
	/// sheet scale in percent.
	/// </remarks>
	public class Draw
	{
		/// <summary>円弧の点の間隔（度）</summary>
		private const int ArcStep = 5;

		/// <summary>塗りつぶしパターン 2～18 の 8x4 ドット（1 行 1 バイト、上の行が上位バイト、1 が前景色）</summary>
		private static readonly uint[] patterns = {
			0xAA55AA55, 0xEEBBEEBB, 0x88228822, 0xFFFF0000, 0xCCCCCCCC, 0xCC663399, 0x3366CC99, 0xCCCC3333,
			0x99FF66FF, 0xFF000000, 0x88888888, 0x88442211, 0x11224488, 0xFF888888, 0x99666699, 0x88002200,
			0x80000800,
		};

		/// <summary>罫線の太さ（96dpi のピクセル、BorderStyle の線種番号順）</summary>
		private static readonly float[] borderWidths = { 0, 1, 2, 1, 1, 3, 1, 0.5f, 2, 1, 2, 1, 2, 2 };

		/// <summary>罫線の破線（96dpi のピクセル、null は実線）</summary>
		private static readonly float[][] borderDashes = {
			null, null, null, new float[] { 3, 1 }, new float[] { 1, 1 }, null, null, null,
			new float[] { 9, 3 }, new float[] { 9, 3, 3, 3 }, new float[] { 9, 3, 3, 3 },
			new float[] { 9, 3, 3, 3, 3, 3 }, new float[] { 9, 3, 3, 3, 3, 3 }, new float[] { 11, 1, 5, 1 },
		};

		/// <summary>図形の線の破線（ShapeLine.style のビット 8-13、ST_PresetLineDashValues の番号、線の太さの倍数）</summary>
		private static readonly float[][] shapeDashes = {
			null, new float[] { 1, 1 }, new float[] { 3, 1 }, new float[] { 4, 3 }, new float[] { 4, 3, 1, 3 },
			new float[] { 8, 3 }, new float[] { 8, 3, 1, 3 }, new float[] { 8, 3, 1, 3, 1, 3 },
		};

		/// <summary>図形の線の多重線（ShapeLine.style のビット 4-7：一重、二重、太細、細太、三重）</summary>
		private static readonly float[][] compounds = {
			null, new float[] { 0, 1 / 3f, 2 / 3f, 1 }, new float[] { 0, 0.6f, 0.8f, 1 },
			new float[] { 0, 0.2f, 0.4f, 1 }, new float[] { 0, 0.2f, 0.4f, 0.6f, 0.8f, 1 },
		};

		private Document document;
		private ExcelFileType excelFileType;
		private ViewGraphics viewGraphics;
		private DrawShape drawShape;
		/// <summary>
		/// Percent: 100 keeps point and EMU sizes at their size for the current dpi.
		/// </summary>
		private int zoom = 100;
		/// <summary>
		/// The default 96 stands for 96 dpi at a sheet scale of 100%.
		/// </summary>
		private double pageZoom = 96;
		private Point offset;
		private int dpiX = 96;
		private int dpiY = 96;
		private bool noDraw;
		private bool metaOut;

		private string defFontName;
		private double defFontPoint;
		private int defFontStyle;
		private int defULine;
		/// <summary>
		/// Used only for indents: one indent step is three of these widths.
		/// </summary>
		private int charWidth;

		/// <summary>
		/// Keyed by name, size rounded to two decimals, and style, so repeated sizes share one Font
		/// object.
		/// </summary>
		private readonly Dictionary<string, Font> fonts = new Dictionary<string, Font>();
		/// <summary>
		/// Keyed by the cached Font objects, so equal keys from GetFont also share their measured
		/// widths.
		/// </summary>
		private readonly Dictionary<Font, Dictionary<char, float>> charWidths = new Dictionary<Font, Dictionary<char, float>>();
		/// <summary>
		/// MeasureTrailingSpaces gives a lone space a width; without it a measured space would
		/// count as zero and wrapping at spaces would go wrong.
		/// </summary>
		private readonly StringFormat typographic;

		public Draw()
		{
			// The shape renderer gets this instance; DrawShape below only forwards to it.
			drawShape = new DrawShape(this);
			typographic = new StringFormat(StringFormat.GenericTypographic);
			typographic.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
		}

		/// <summary>ドキュメント</summary>
		public Document Document
		{
			set { document = value; }
		}

		/// <summary>ファイルの種類（図形の種類の番号の読み方が変わる）</summary>
		public ExcelFileType ExcelFileType
		{
			get { return excelFileType; }
			set { excelFileType = value; }
		}

		/// <summary>描画先</summary>
		public ViewGraphics ViewGraphics
		{
			get { return viewGraphics; }
			set { viewGraphics = value; }
		}

		/// <summary>拡大率（%、表示倍率×シートの拡大縮小率）</summary>
		public int Zoom
		{
			set { zoom = value; }
		}

		/// <summary>
		/// 96dpi にシートの拡大縮小率を掛けたもの。塗りつぶしパターンの 1 ドットは 96dpi の 1 ピクセルを
		/// この率で縮めた大きさで、表示倍率では変わらない。
		/// </summary>
		public double PageZoom
		{
			set { pageZoom = value; }
		}

		/// <summary>描画位置のずれ（ページの原点が来る位置）</summary>
		public Point Offset
		{
			get { return offset; }
			set { offset = value; }
		}

		/// <summary>計測だけ：文字は描かず、その範囲を透明色で塗る（メタファイルに範囲だけを残す）</summary>
		public bool NoDraw
		{
			set { noDraw = value; }
		}

		/// <summary>メタファイルへの出力：パターンのドットは描かない（テクスチャはメタファイルに残らない）</summary>
		public bool MetaOut
		{
			set { metaOut = value; }
		}

		/// <summary>標準フォントの数字の幅（ピクセル、拡大率を掛ける前）</summary>
		public int CharWidth
		{
			get { return charWidth; }
		}

		/// <summary>解像度</summary>
		public void SetDpi(int x, int y)
		{
			dpiX = x;
			dpiY = y;
		}

		/// <summary>
		/// 標準フォント（フォント名もポイントもない文字列の区間に使う）と、その数字の幅
		/// </summary>
		public void SetDefaultFont(string fontName, double fontPoint, int fontStyle, int underLine, int width)
		{
			defFontName = fontName;
			defFontPoint = fontPoint;
			defFontStyle = fontStyle;
			defULine = underLine;
			charWidth = width;
		}

		/// <summary>図形の描画（rc は 2 つの角）</summary>
		public void DrawShape(ViewGraphics g, Rectangle rc, ShapeInfo shapeInfo, bool flg)
		{
			drawShape.Draw(g, rc, shapeInfo, flg);
		}

		/// <summary>pt[index] から pt[index + 1] への向き（ラジアン、y は下向き）</summary>
		public double GetRadian(Point[] pt, int index)
		{
			// Example: from (0,0) to (0,10) gives π/2, pointing down the page.
			return Math.Atan2(pt[index + 1].Y - pt[index].Y, pt[index + 1].X - pt[index].X);
		}

		/// <summary>EMU（914400 で 1 インチ）を描画の単位にする</summary>
		public int ConvertValue(uint value)
		{
			// Example: 914400 EMU at dpiX 96 and zoom 100 gives 96; 12700 EMU gives 1.33, which
			// rounds to 1.
			return (int)(value * (double)dpiX * zoom / (914400d * 100) + 0.5);
		}

		/// <summary>点を angle 度（時計回り）回して (x, y) だけずらす</summary>
		public void PolyOffset(int x, int y, int angle, Point[] pt, int count)
		{
			double radian = angle * Math.PI / 180;
			double cos = Math.Cos(radian);
			double sin = Math.Sin(radian);
			for (int i = 0; i < count; i++)
			{
				double px = pt[i].X;
				double py = pt[i].Y;
				// Rotation with y pointing down, so a positive angle turns clockwise on screen:
				// (10,0) turned by 90 becomes (0,10), then (x, y) is added.
				pt[i] = new Point(x + (int)Math.Round(px * cos - py * sin), y + (int)Math.Round(px * sin + py * cos));
			}
		}

		/// <summary>
		/// 楕円の弧の点を pt の先頭から書き、その数を count に返す。rc は楕円に外接する矩形の 2 つの角、
		/// 角度は右から時計回り（90 が下）で、ArcStep 度ごと。
		/// </summary>
		public void MakeCircleArc(Point[] pt, Rectangle rc, ref int count, int start, int end)
		{
			// Centre and radii come from the two corners. pt needs room for (end-start)/5 + 2
			// points.
			double cx = (rc.X + rc.Width) / 2d;
			double cy = (rc.Y + rc.Height) / 2d;
			double rx = (rc.Width - rc.X) / 2d;
			double ry = (rc.Height - rc.Y) / 2d;
			count = 0;
			// The last step is clamped to end, so end is always included. Example: 0 to 12 gives
			// angles 0, 5, 10, 12. When start is past end, only the end point is written.
			for (int angle = start; ; angle += ArcStep)
			{
				if (angle > end)
				{
					angle = end;
				}
				double radian = angle * Math.PI / 180;
				pt[count++] = new Point((int)Math.Round(cx + rx * Math.Cos(radian)), (int)Math.Round(cy + ry * Math.Sin(radian)));
				if (angle == end)
				{
					break;
				}
			}
		}

		/// <summary>角丸矩形の閉じた輪郭（rc は 2 つの角、左上の角から時計回り）</summary>
		public Point[] MakeRoundRect(Rectangle rc, int radius, ref int count)
		{
			int d = radius * 2;
			Rectangle[] corners = {
				new Rectangle(rc.X, rc.Y, rc.X + d, rc.Y + d),
				new Rectangle(rc.Width - d, rc.Y, rc.Width, rc.Y + d),
				new Rectangle(rc.Width - d, rc.Height - d, rc.Width, rc.Height),
				new Rectangle(rc.X, rc.Height - d, rc.X + d, rc.Height),
			};
			// One quarter arc at 5° steps has 19 points, so the outline needs at most 4*19 + 1.
			Point[] arc = new Point[90 / ArcStep + 1];
			Point[] pt = new Point[corners.Length * arc.Length + 1];
			count = 0;
			for (int i = 0; i < corners.Length; i++)
			{
				int n = 0;
				MakeCircleArc(arc, corners[i], ref n, 180 + i * 90, 270 + i * 90);
				for (int j = 0; j < n; j++)
				{
					// Drops points equal to the last one kept, where two arcs meet. With radius 0
					// each corner collapses to one point, giving 4 corners plus the closing point.
					if (count == 0 || pt[count - 1] != arc[j])
					{
						pt[count++] = arc[j];
					}
				}
			}
			pt[count++] = pt[0];
			return pt;
		}

		/// <summary>
		/// 多角形の各辺を width だけ内側（outside なら外側）へ平行にずらした多角形。閉じた輪郭（先頭と
		/// 末尾が同じ点）は閉じたまま返し、close なら開いた輪郭も閉じる。count は返す点の数になる。
		/// </summary>
		public Point[] MakePolyPoint(Point[] pt, ref int count, bool close, int width, bool outside)
		{
			int n = count;
			// A closed outline repeats its first point at the end; that copy is left out of the
			// offsetting and added back afterwards.
			bool closed = n > 1 && pt[0] == pt[n - 1];
			if (closed)
			{
				n--;
			}
			Point[] result = new Point[n + 1];
			// The sign of the area tells on which side of its edges the inside lies.
			double area = 0;
			for (int i = 0; i < n; i++)
			{
				Point b = pt[(i + 1) % n];
				area += (double)pt[i].X * b.Y - (double)b.X * pt[i].Y;
			}
			// The area sign makes the left normals point inward or outward whatever the winding
			// direction, so width always moves toward the side that was asked for.
			double d = (outside ? -width : width) * Math.Sign(area);
			for (int i = 0; i < n; i++)
			{
				int p = i;
				int q = i;
				// Skips neighbours that coincide with this point, so a zero-length edge does not
				// give an empty normal; if every point is equal the search stops at i.
				do { p = (p + n - 1) % n; } while (p != i && pt[p] == pt[i]);
				do { q = (q + 1) % n; } while (q != i && pt[q] == pt[i]);
				PointF n1 = LeftNormal(pt[p], pt[i]);
				PointF n2 = LeftNormal(pt[i], pt[q]);
				// The corner moves along the sum of both edge normals, scaled so that each edge keeps
				// the distance d; a spike sharper than that limit moves along the first normal only.
				double k = 1 + n1.X * n2.X + n1.Y * n2.Y;
				double mx = n1.X + n2.X;
				double my = n1.Y + n2.Y;
				if (k < 0.125)
				{
					mx = n1.X;
					my = n1.Y;
					k = 1;
				}
				result[i] = new Point((int)Math.Round(pt[i].X + d * mx / k), (int)Math.Round(pt[i].Y + d * my / k));
			}
			if (closed || close)
			{
				result[n++] = result[0];
			}
			count = n;
			return result;
		}

		/// <summary>
		/// 多角形の塗りつぶし。style のビット 0-4 はパターン（0,1:前景色で単色、2～18:セルと同じパターンを
		/// 前景色と背景色で、31:塗らない）、ビット 5-7 と 20-21 は GradationType（前景色から背景色へ）。
		/// </summary>
		public void PolygonEx(Point[] pt, int count, int style, Color foreColor, Color backColor)
		{
			// Only bits 0-4 count as the pattern here.
			int pattern = style & 0x1F;
			// Fewer than three points enclose nothing.
			if (count < 3 || pattern == 0x1F)
			{
				return;
			}
			if ((style & 0xE0) != 0)
			{
				// The gradation gets its own copy of the first count points, together with their
				// bounding corners.
				Point[] outline = new Point[count];
				Array.Copy(pt, outline, count);
				Gradation gradation = new Gradation();
				gradation.SetType(style);
				gradation.Add(0, foreColor);
				gradation.Add(100, backColor);
				gradation.Draw(this, Bounds(outline), outline);
				return;
			}
			// Patterns 0 and 1 fill with the fore colour only; other patterns tile the dot pattern
			// scaled by PageZoom.
			Brush brush = pattern <= 1 ? new SolidBrush(foreColor) : PatternBrush(pattern, foreColor, backColor);
			viewGraphics.FillPolygon(brush, Shift(pt, count));
			brush.Dispose();
		}

		/// <summary>
		/// 折れ線（先頭と末尾が同じなら閉じた輪郭）。width は EMU、style は ShapeLine.style（下位 4 ビットが
		/// 0 なら描かない、ビット 4-7 は多重線、ビット 8-13 は破線）。pen があればそれで描く。
		/// 線の背景色は使わない。
		/// </summary>
		public void PolylineEx(Point[] pt, int count, int width, int style, Color foreColor, Color backColor, Pen pen)
		{
			// Fewer than two points, or zero low bits, draw nothing.
			if (count < 2 || (style & 0x0F) == 0)
			{
				return;
			}
			Pen linePen = pen;
			if (linePen == null)
			{
				// The width is converted from EMU at the current dpi and zoom, and kept to at
				// least one pixel.
				linePen = new Pen(foreColor, Math.Max(1, ConvertValue((uint)width)));
				linePen.LineJoin = LineJoin.Round;
				int dash = (style >> 8) & 0x3F;
				// GDI+ dash patterns are multiples of the pen width, so dashes grow with thicker
				// lines; an unknown dash number draws solid.
				if (dash < shapeDashes.Length && shapeDashes[dash] != null)
				{
					linePen.DashPattern = shapeDashes[dash];
				}
				int compound = (style >> 4) & 0x0F;
				if (compound < compounds.Length && compounds[compound] != null)
				{
					linePen.CompoundArray = compounds[compound];
				}
			}
			PointF[] points = Shift(pt, count);
			// Needs more than three points, so a three-point line that returns to its start is
			// still drawn as separate segments.
			if (count > 3 && pt[0] == pt[count - 1])
			{
				// A closed outline is drawn as a polygon so its corners are joined.
				Array.Resize(ref points, count - 1);
				viewGraphics.DrawPolygon(linePen, points);
			}
			else
			{
				for (int i = 1; i < count; i++)
				{
					viewGraphics.DrawLine(linePen, points[i - 1], points[i]);
				}
			}
			// A pen passed in belongs to the caller and is not disposed here.
			if (pen == null)
			{
				linePen.Dispose();
			}
		}

		/// <summary>
		/// 罫線。style のビット 24 以上が BorderStyle の線種番号、color は COLORREF。線の太さと破線は
		/// 96dpi の画面のピクセルを拡大率に合わせたもの。
		/// </summary>
		public void LineOut(int x1, int y1, int x2, int y2, int style, int color)
		{
			// Only the top byte picks the line kind; kind 0 or a number past the tables draws
			// nothing.
			int kind = (style >> 24) & 0xFF;
			if (kind == 0 || kind >= borderWidths.Length)
			{
				return;
			}
			// unit is 1 at 96 dpi and 100%; at 300 dpi and zoom 100 it is 3.125. It is never below
			// 1.
			float unit = Math.Max(1f, dpiX * zoom / 9600f);
			Pen pen = new Pen(ColorFromRef(color), Math.Max(1f, borderWidths[kind] * unit));
			if (borderDashes[kind] != null)
			{
				// A dash pattern is given in multiples of the pen width.
				float[] dashes = new float[borderDashes[kind].Length];
				for (int i = 0; i < dashes.Length; i++)
				{
					// Dividing by the width keeps dash lengths in pixels. Example: kind 8 (width
					// 2) gets {4.5, 1.5}, which GDI+ multiplies back to 9 and 3.
					dashes[i] = borderDashes[kind][i] / borderWidths[kind];
				}
				pen.DashPattern = dashes;
			}
			else
			{
				// Square ends reach half the width past the corner, so meeting borders leave no notch.
				pen.StartCap = LineCap.Square;
				pen.EndCap = LineCap.Square;
			}
			PointF a = new PointF(x1 + offset.X, y1 + offset.Y);
			PointF b = new PointF(x2 + offset.X, y2 + offset.Y);
			// Kind 6 draws two lines, each moved one unit to either side along the unit normal of
			// the segment; a zero-length segment draws nothing.
			if (kind == 6)
			{
				// 二重線：細線 2 本を中心から 1 ピクセルずつ離す
				double length = Math.Sqrt((double)(x2 - x1) * (x2 - x1) + (double)(y2 - y1) * (y2 - y1));
				if (length > 0)
				{
					float nx = (float)(-(y2 - y1) / length * unit);
					float ny = (float)((x2 - x1) / length * unit);
					viewGraphics.DrawLine(pen, a.X + nx, a.Y + ny, b.X + nx, b.Y + ny);
					viewGraphics.DrawLine(pen, a.X - nx, a.Y - ny, b.X - nx, b.Y - ny);
				}
			}
			else
			{
				viewGraphics.DrawLine(pen, a, b);
			}
			pen.Dispose();
		}

		/// <summary>
		/// セルの塗りつぶし（rect は 2 つの角、pattern は CellAttrInfo.fls、色は COLORREF。単色の色は
		/// GetAttr が背景色に入れる）。isBase なら下地を背景色で塗り、そうでなければパターンのドットを前景色で重ねる。
		/// </summary>
		public void PatternOut(Rectangle rect, short pattern, int foreColor, int backColor, bool isBase)
		{
			// Patterns outside 1 to 18 draw nothing. The overlay pass also skips pattern 1, which
			// the base pass already filled, and skips everything when writing a metafile.
			if (pattern <= 0 || pattern > patterns.Length + 1 || (!isBase && (pattern == 1 || metaOut)))
			{
				return;
			}
			Brush brush;
			if (isBase)
			{
				brush = new SolidBrush(ColorFromRef(backColor));
			}
			else
			{
				// A transparent background lets the base colour from the first pass show between
				// the dots.
				brush = PatternBrush(pattern, ColorFromRef(foreColor), Color.Transparent);
			}
			// Converts the two corners to a width and height and moves the rectangle by Offset.
			viewGraphics.FillRectangle(brush, new Rectangle(rect.X + offset.X, rect.Y + offset.Y, rect.Width - rect.X, rect.Height - rect.Y));
			brush.Dispose();
		}

		/// <summary>パターン 1 つ分（8x8 ドット、1 ドット 1 ピクセル）の画像（色は COLORREF、単色は背景色）</summary>
		public Bitmap GetPatternBitmap(short pattern, int foreColor, int backColor)
		{
			return PatternBitmap(pattern, ColorFromRef(foreColor), ColorFromRef(backColor), 1);
		}

		/// <summary>
		/// グラデーションの 1 区間。pt の多角形の中で、rc（2 つの角）に対する割合 perStart～perEnd（%）の
		/// 帯を startColor から endColor へ塗る。type は 1:上から下 2:左から右 3:左上から右下 4:右上から左下
		/// 5:左上の角から 9:中央から。
		/// </summary>
		public void DrawGradation2(Rectangle rc, Point[] pt, int type, int perStart, int perEnd, Color startColor, Color endColor)
		{
			// Each axis is a linear function a*u + b*v + c of the position (u, v) in rc, both 0..1. The
			// progress is the largest of them, so the corner and centre types give rectangular rings.
			double[][] axes;
			// Example: type 9 takes the largest of 2u-1, 1-2u, 2v-1 and 1-2v, which is 0 at the
			// centre and 1 on every edge; type 3 is (u+v)/2.
			switch (type)
			{
				case 1: axes = new[] { new double[] { 0, 1, 0 } }; break;
				case 2: axes = new[] { new double[] { 1, 0, 0 } }; break;
				case 3: axes = new[] { new double[] { 0.5, 0.5, 0 } }; break;
				case 4: axes = new[] { new double[] { -0.5, 0.5, 0.5 } }; break;
				case 5: axes = new[] { new double[] { 1, 0, 0 }, new double[] { 0, 1, 0 } }; break;
				case 9: axes = new[] { new double[] { 2, 0, -1 }, new double[] { -2, 0, 1 }, new double[] { 0, 2, -1 }, new double[] { 0, -2, 1 } }; break;
				default: return;
			}
			double w = rc.Width - rc.X;
			double h = rc.Height - rc.Y;
			// A zero-width or zero-height reference rectangle cannot be normalised, so nothing is
			// drawn.
			if (w == 0 || h == 0)
			{
				return;
			}
			PointF[] outline = new PointF[pt.Length];
			for (int i = 0; i < pt.Length; i++)
			{
				// The outline moves into rc's 0..1 space, where the axis formulas apply.
				outline[i] = new PointF((float)((pt[i].X - rc.X) / w), (float)((pt[i].Y - rc.Y) / h));
			}
			// Each percent step is one band. Its colour is taken at the middle of the band: with
			// perStart 0 and perEnd 50, band 0 uses ratio 0.5/50 = 0.01.
			for (int per = perStart; per < perEnd; per++)
			{
				float ratio = (per + 0.5f - perStart) / (perEnd - perStart);
				SolidBrush brush = new SolidBrush(Color.FromArgb(
					Mix(startColor.A, endColor.A, ratio), Mix(startColor.R, endColor.R, ratio),
					Mix(startColor.G, endColor.G, ratio), Mix(startColor.B, endColor.B, ratio)));
				// The band of each axis is where that axis is the largest and lies within per..per+1.
				for (int k = 0; k < axes.Length; k++)
				{
					double[] a = axes[k];
					// The first cut keeps where axis ≥ per/100 and the second keeps where axis ≤
					// (per+1)/100.
					PointF[] piece = Cut(outline, a[0], a[1], a[2] - per / 100d);
					piece = Cut(piece, -a[0], -a[1], (per + 1) / 100d - a[2]);
					for (int j = 0; j < axes.Length; j++)
					{
						if (j != k)
						{
							// Keeps only the part where axis k is at least axis j, so each point
							// belongs to its largest axis.
							piece = Cut(piece, a[0] - axes[j][0], a[1] - axes[j][1], a[2] - axes[j][2]);
						}
					}
					if (piece.Length >= 3)
					{
						for (int i = 0; i < piece.Length; i++)
						{
							// Back from unit space to pixels, plus Offset.
							piece[i] = new PointF((float)(rc.X + piece[i].X * w + offset.X), (float)(rc.Y + piece[i].Y * h + offset.Y));
						}
						viewGraphics.FillPolygon(brush, piece);
					}
				}
				brush.Dispose();
			}
		}

		/// <summary>
		/// 文字列の描画。
		/// </summary>
		/// <param name="textInfo">文字列の区間（先頭の \x01,\x02 は数値・文字列の印で描かない。\x04 の次の文字は幅いっぱいに繰り返す）</param>
		/// <param name="count">区間の数</param>
		/// <param name="rect">拡大前の文字の枠（使わない。大きさは Zoom から求める）</param>
		/// <param name="drawRect">文字の枠（2 つの角）</param>
		/// <param name="trot">回転（0～90:左回り 91～180:右回りに trot-90 度 255:縦書き）</param>
		/// <param name="alcV">縦位置（CellAttrInfo.alcV）</param>
		/// <param name="fWrap">折り返す</param>
		/// <param name="alc">横位置（CellAttrInfo.alc、0 は左）</param>
		/// <param name="fShrinkToFit">縮小して全体を表示する</param>
		/// <param name="cIndent">インデント（1 つが数字 3 文字分）</param>
		/// <param name="clipRect">はみ出した文字を切る範囲（2 つの角）</param>
		/// <param name="lineSpace">行の間に足す間隔（ピクセル）</param>
		/// <param name="lineBreak">改行で行を分ける（ヘッダー・フッター。false なら折り返すときだけ）</param>
		/// <param name="isMetaDraw">計測だけ（NoDraw と同じく、文字の範囲を透明色で塗る）</param>
		public void TextOut(TextInfo[] textInfo, int count, Rectangle rect, Rectangle drawRect, int trot, int alcV,
			int fWrap, int alc, int fShrinkToFit, int cIndent, Rectangle clipRect, int lineSpace, bool lineBreak,
			bool isMetaDraw = false)
		{
			// Besides fWrap, alc 5 or 7 and alcV 3 or 4 also turn wrapping on; stacked text turns
			// it off again below.
			bool wrap = fWrap != 0 || alc == 5 || alc == 7 || alcV == 3 || alcV == 4;
			bool stacked = trot == 255;
			// Example: trot 45 gives 45, trot 135 gives -45, and 255 (stacked) gives 0.
			float angle = trot > 0 && trot <= 90 ? trot : trot > 90 && trot <= 180 ? 90 - trot : 0;
			float boxWidth = drawRect.Width - drawRect.X;
			float boxHeight = drawRect.Height - drawRect.Y;
			// Example: cIndent 2, charWidth 7 and zoom 150 give 2*3*7*1.5 = 63 pixels.
			float indent = cIndent * 3 * charWidth * zoom / 100f;
			float frameLeft = drawRect.X + (alc == 1 || alc == 4 || alc == 5 || alc == 7 ? indent : 0);
			float frameWidth = boxWidth - (alc == 7 ? 2 * indent : alc == 2 || alc == 6 ? 0 : indent);
			// Line length for wrapping, filling and shrinking. Text at any other angle gets no
			// limit, so it never wraps or shrinks.
			float length = angle == 0 ? frameWidth : Math.Abs(angle) == 90 ? boxHeight : float.MaxValue;
			if (stacked)
			{
				wrap = false;
			}

			List<TextRun> runs = new List<TextRun>();
			List<char> chars = new List<char>();
			List<int> runOf = new List<int>();
			int fillAt = -1;
			for (int i = 0; i < count; i++)
			{
				string text = textInfo[i].text ?? "";
				// Only the first run can carry the \x01 or \x02 marker.
				if (i == 0 && text.Length > 0 && (text[0] == '\x01' || text[0] == '\x02'))
				{
					text = text.Substring(1);
				}
				runs.Add(new TextRun(textInfo[i]));
				foreach (char c in text)
				{
					if (c == '\x04')
					{
						fillAt = chars.Count;
					}
					else if (c != '\r' && (c != '\n' || lineBreak || wrap || stacked))
					{
						// \r is always dropped. \n is kept only when lines break on it, wrap, or
						// stack; otherwise the text stays on one line. \x04 is never stored:
						// fillAt points at the character after it.
						chars.Add(c);
						runOf.Add(i);
					}
				}
			}
			// With count 0 nothing is laid out or drawn.
			if (runs.Count == 0)
			{
				return;
			}

			float scale = 1;
			List<TextLine> lines = null;
			// A second pass runs only when shrink-to-fit must scale the fonts; both passes rebuild
			// the fonts at the current scale.
			for (int pass = 0; pass < 2; pass++)
			{
				foreach (TextRun run in runs)
				{
					SetRunFont(run, scale);
				}
				// Runs only in the first pass, so the repeated character is not multiplied again
				// after shrinking.
				if (pass == 0 && fillAt >= 0 && fillAt < chars.Count && !wrap && angle == 0 && !stacked)
				{
					// The character after \x04 is repeated as often as it fits beside the rest.
					float rest = 0;
					for (int i = 0; i < chars.Count; i++)
					{
						rest += i == fillAt || chars[i] == '\n' ? 0 : CharWidthOf(runs[runOf[i]].font, chars[i]);
					}
					float one = CharWidthOf(runs[runOf[fillAt]].font, chars[fillAt]);
					// Example: length 100, other characters 40 and one copy 6 give 10 copies.
					// times below 1 removes the character, and a zero width leaves it alone.
					int times = one > 0 ? (int)((length - rest) / one) : 1;
					for (int i = 1; i < times; i++)
					{
						chars.Insert(fillAt, chars[fillAt]);
						runOf.Insert(fillAt, runOf[fillAt]);
					}
					if (times < 1)
					{
						chars.RemoveAt(fillAt);
						runOf.RemoveAt(fillAt);
					}
				}
				lines = BreakLines(chars, runOf, runs, wrap, length);
				if (pass == 0 && alc == 4 && lines.Count == 1 && lines[0].width > 0 && angle == 0 && !stacked)
				{
					// 繰り返し：文字列全体を幅に入るだけ並べる
					int times = (int)(length / lines[0].width);
					int n = chars.Count;
					for (int i = 1; i < times; i++)
					{
						chars.AddRange(chars.GetRange(0, n));
						runOf.AddRange(runOf.GetRange(0, n));
					}
					lines = BreakLines(chars, runOf, runs, false, length);
				}
				float widest = 0;
				foreach (TextLine line in lines)
				{
					widest = Math.Max(widest, line.width);
				}
				// The loop stops unless shrink-to-fit is on, the text neither wraps nor stacks,
				// and the widest line exceeds length.
				if (pass == 1 || fShrinkToFit == 0 || wrap || stacked || widest <= length || widest == 0)
				{
					break;
				}
				// Example: widest 150 and length 100 give scale 0.667, so the second pass uses
				// two-thirds size fonts.
				scale = length / widest;
			}

			// 縦書きは 1 文字ずつ縦に並べ、改行ごとに右の列へ移る
			float blockWidth = 0;
			float blockHeight = 0;
			foreach (TextLine line in lines)
			{
				if (stacked)
				{
					line.columnWidth = 0;
					line.columnHeight = 0;
					for (int i = line.start; i < line.end; i++)
					{
						TextRun run = runs[runOf[i]];
						// In a stacked column, width is the widest character and height is the sum
						// of the run heights.
						line.columnWidth = Math.Max(line.columnWidth, CharWidthOf(run.font, chars[i]));
						line.columnHeight += run.height;
					}
					blockWidth += line.columnWidth;
					blockHeight = Math.Max(blockHeight, line.columnHeight);
				}
				else
				{
					blockWidth = Math.Max(blockWidth, line.width);
					blockHeight += line.height;
				}
			}
			float gap = lineSpace;
			if (!stacked && lines.Count > 1 && (alcV == 3 || alcV == 4) && angle == 0)
			{
				// Example: box height 100, block 60 and three lines give gaps of 20; lineSpace is
				// the minimum.
				gap = Math.Max(lineSpace, (boxHeight - blockHeight) / (lines.Count - 1));
			}
			if (!stacked)
			{
				blockHeight += gap * (lines.Count - 1);
			}

			// The block is placed in the frame; rotated text places its bounding box and turns about
			// that box's centre.
			double radian = angle * Math.PI / 180;
			// Horizontal text aligns within the indented frame; rotated and stacked text aligns
			// within the block itself.
			float frameW = angle == 0 && !stacked ? frameWidth : blockWidth;
			// Bounding box of the turned block: 100 × 20 at 90° becomes 20 × 100.
			float boundsWidth = (float)(Math.Abs(blockWidth * Math.Cos(radian)) + Math.Abs(blockHeight * Math.Sin(radian)));
			float boundsHeight = (float)(Math.Abs(blockWidth * Math.Sin(radian)) + Math.Abs(blockHeight * Math.Cos(radian)));
			float left = alc == 3 ? drawRect.Width - indent - boundsWidth
				: alc == 2 || alc == 6 ? drawRect.X + (boxWidth - boundsWidth) / 2 : frameLeft;
			if (angle == 0 && !stacked)
			{
				left = frameLeft;
				boundsWidth = frameWidth;
			}
			// alcV 1, or alcV 4 with a single line, centres the block; alcV 2 puts it at the
			// bottom; other values put it at the top.
			float top = alcV == 1 || (alcV == 4 && lines.Count == 1) ? drawRect.Y + (boxHeight - boundsHeight) / 2
				: alcV == 2 ? drawRect.Height - boundsHeight : drawRect.Y;
			RectangleF bounds = new RectangleF(left, top, boundsWidth, boundsHeight);
			float minX = float.MaxValue;
			float maxX = float.MinValue;
			foreach (TextLine line in lines)
			{
				// Line offset inside the frame: alc 3 aligns right, alc 2 or 6 centres, and
				// anything else starts at 0.
				line.x = alc == 3 ? frameW - line.width : alc == 2 || alc == 6 ? (frameW - line.width) / 2 : 0;
				// A single-character line in distributed alignment has nothing to spread, so it is
				// centred.
				if (alc == 7 && line.end - line.start == 1)
				{
					line.x = (frameW - line.width) / 2;
				}
				minX = Math.Min(minX, line.x);
				maxX = Math.Max(maxX, line.x + line.width);
			}
			if (angle == 0 && !stacked)
			{
				// Lines aligned in a frame may overflow it on either side.
				bounds = new RectangleF(left + minX, top, maxX - minX, boundsHeight);
			}

			RectangleF clip = new RectangleF(clipRect.X, clipRect.Y, clipRect.Width - clipRect.X, clipRect.Height - clipRect.Y);
			if (noDraw || isMetaDraw)
			{
				// Measure-only mode leaves a transparent rectangle of the visible text area and
				// draws no glyphs.
				RectangleF area = RectangleF.Intersect(bounds, clip);
				area.Offset(offset.X, offset.Y);
				SolidBrush transparent = new SolidBrush(Color.Transparent);
				viewGraphics.FillRectangle(transparent, area);
				transparent.Dispose();
			}
			else
			{
				DrawLines(runs, chars, runOf, lines, bounds, clip, angle, stacked, alc == 7 ? frameW : 0, gap,
					left, top, blockWidth, blockHeight);
			}
			// Brushes are per call, but fonts stay in the cache.
			foreach (TextRun run in runs)
			{
				run.brush.Dispose();
			}
		}

		/// <summary>
		/// 配置を決めた行を描く（bounds からはみ出すなら clip で切る。spreadWidth が 0 でなければ均等割り付け）
		/// </summary>
		private void DrawLines(List<TextRun> runs, List<char> chars, List<int> runOf, List<TextLine> lines,
			RectangleF bounds, RectangleF clip, float angle, bool stacked, float spreadWidth, float gap,
			float left, float top, float blockWidth, float blockHeight)
		{
			Region savedClip = null;
			// Clipping is set up only when the text does not fit inside the clip rectangle.
			bool clipped = !clip.Contains(bounds);
			if (clipped)
			{
				clip.Offset(offset.X, offset.Y);
				// In GraphicsMode 0 the existing clip is saved and intersected, then restored
				// afterwards; in other modes the clip is replaced and later reset to a large
				// rectangle.
				if (viewGraphics.GraphicsMode == 0)
				{
					savedClip = viewGraphics.Graphics.Clip;
					viewGraphics.SetClip(clip, CombineMode.Intersect);
				}
				else
				{
					viewGraphics.SetClip(clip, CombineMode.Replace);
				}
			}
			System.Drawing.Drawing2D.Matrix savedTransform = null;
			float originX = left + offset.X;
			float originY = top + offset.Y;
			// Turns about the centre of bounds. RotateTransform turns clockwise for positive
			// angles, so -angle turns positive trot counter-clockwise. The block is then drawn
			// centred on the new origin.
			if (angle != 0 && !stacked)
			{
				savedTransform = viewGraphics.Transform;
				viewGraphics.TranslateTransform(bounds.X + bounds.Width / 2 + offset.X, bounds.Y + bounds.Height / 2 + offset.Y);
				viewGraphics.RotateTransform(-angle);
				originX = -blockWidth / 2;
				originY = -blockHeight / 2;
			}

			float y = originY;
			float columnX = originX;
			foreach (TextLine line in lines)
			{
				if (stacked)
				{
					// Each character is centred in its column, and rows advance by run height;
					// columns go left to right.
					float cy = originY;
					for (int i = line.start; i < line.end; i++)
					{
						TextRun run = runs[runOf[i]];
						float w = CharWidthOf(run.font, chars[i]);
						DrawPiece(run, chars[i].ToString(), columnX + (line.columnWidth - w) / 2, cy + run.ascent, w);
						cy += run.height;
					}
					columnX += line.columnWidth;
					continue;
				}
				float baseline = y + line.ascent;
				float x = originX + line.x;
				// Distributed lines spread their characters over the frame.
				float spread = spreadWidth != 0 && line.end - line.start > 1 ? (spreadWidth - line.width) / (line.end - line.start - 1) : 0;
				int start = line.start;
				while (start < line.end)
				{
					int end = start + 1;
					// Consecutive characters of one run are drawn as one string, except when
					// spreading, where each character is placed alone.
					while (spread == 0 && end < line.end && runOf[end] == runOf[start])
					{
						end++;
					}
					TextRun run = runs[runOf[start]];
					string text = new string(chars.GetRange(start, end - start).ToArray());
					float w = 0;
					for (int i = start; i < end; i++)
					{
						w += CharWidthOf(run.font, chars[i]);
					}
					DrawPiece(run, text, x, baseline, w);
					x += w + spread;
					start = end;
				}
				y += line.height + gap;
			}

			if (savedTransform != null)
			{
				viewGraphics.Transform = savedTransform;
			}
			if (clipped)
			{
				if (savedClip != null)
				{
					viewGraphics.SetClip(savedClip, CombineMode.Replace);
					savedClip.Dispose();
				}
				else
				{
					// With no saved clip, a very large rectangle stands for removing the clip.
					viewGraphics.SetClip(new Rectangle(-0x100000, -0x100000, 0x200000, 0x200000), CombineMode.Replace);
				}
			}
		}

		/// <summary>文字列の区間の一部を基準線 baseline に合わせて描き、下線と取消線を引く</summary>
		private void DrawPiece(TextRun run, string text, float x, float baseline, float width)
		{
			// The shifted baseline; DrawString takes a top edge, so the font ascent is subtracted.
			float y = baseline + run.shift;
			viewGraphics.DrawString(text, run.font, run.brush, x, y - run.fontAscent, typographic);
			if (run.underLine == 0 && (run.style & 4) == 0)
			{
				return;
			}
			float size = run.font.Size;
			// The pen width follows the font size: a 32-pixel font gives 2, and small fonts get 1.
			Pen pen = new Pen(run.color, Math.Max(1f, size / 16));
			if (run.underLine != 0)
			{
				float under = y + Math.Max(pen.Width, run.fontDescent / 3);
				viewGraphics.DrawLine(pen, x, under, x + width, under);
				if (run.underLine == 2)
				{
					// The second underline is two pen widths below the first.
					viewGraphics.DrawLine(pen, x, under + pen.Width * 2, x + width, under + pen.Width * 2);
				}
			}
			if ((run.style & 4) != 0)
			{
				float strike = y - run.fontAscent * 0.3f;
				viewGraphics.DrawLine(pen, x, strike, x + width, strike);
			}
			pen.Dispose();
		}

		/// <summary>文字を行に分ける（改行、折り返すなら幅 length を超える前で、空白があればその後ろで）</summary>
		private List<TextLine> BreakLines(List<char> chars, List<int> runOf, List<TextRun> runs, bool wrap, float length)
		{
			List<TextLine> lines = new List<TextLine>();
			TextLine line = new TextLine(0);
			int lastSpace = -1;
			for (int i = 0; i < chars.Count; i++)
			{
				if (chars[i] == '\n')
				{
					// The \n ends the current line and belongs to neither line.
					lines.Add(line.Close(i, chars, runOf, runs, this));
					line = new TextLine(i + 1);
					lastSpace = -1;
					continue;
				}
				float w = CharWidthOf(runs[runOf[i]].font, chars[i]);
				// A break happens only after the first character of a line, and never at a space,
				// so trailing spaces hang past the edge.
				if (wrap && i > line.start && line.width + w > length && chars[i] != ' ')
				{
					// Example: "ab cd" overflowing at 'd' closes "ab" before the space, starts the
					// new line at 'c' and re-measures it before adding 'd'.
					int next = lastSpace > line.start ? lastSpace + 1 : i;
					lines.Add(line.Close(lastSpace > line.start ? lastSpace : i, chars, runOf, runs, this));
					line = new TextLine(next);
					lastSpace = -1;
					for (int j = next; j < i; j++)
					{
						line.width += CharWidthOf(runs[runOf[j]].font, chars[j]);
					}
				}
				if (chars[i] == ' ')
				{
					lastSpace = i;
				}
				line.width += w;
			}
			// The last line is always added, so text with no characters still yields one empty
			// line for the height.
			lines.Add(line.Close(chars.Count, chars, runOf, runs, this));
			return lines;
		}

		/// <summary>区間のフォント・色・寸法を決める（上付き・下付きは 2/3 の大きさ）</summary>
		private void SetRunFont(TextRun run, float scale)
		{
			TextInfo ti = run.info;
			// A run with its own name or size uses its own style and underline even when they are
			// 0; otherwise a nonzero value still overrides the default.
			bool own = !string.IsNullOrEmpty(ti.fontName) || ti.fontPoint > 0;
			string name = string.IsNullOrEmpty(ti.fontName) ? defFontName : ti.fontName;
			double point = ti.fontPoint > 0 ? ti.fontPoint : defFontPoint;
			run.style = own || ti.fontStyle != 0 ? ti.fontStyle : defFontStyle;
			run.underLine = own || ti.fontULine != 0 ? ti.fontULine : defULine;
			// Example: 11 pt at dpiY 96 and zoom 100 gives 14.67 pixels before the shrink scale.
			float size = (float)(point * dpiY / 72 * zoom / 100) * scale;
			bool script = (run.style & 0x18) != 0;
			// Bits 3 and 4 (superscript, subscript) shrink the font; bits 0-1 map to FontStyle
			// Bold and Italic.
			run.font = GetFont(name, script ? size * 2 / 3 : size, (FontStyle)(run.style & 3));
			FontFamily family = run.font.FontFamily;
			FontStyle fontStyle = run.font.Style;
			float em = family.GetEmHeight(fontStyle);
			run.fontAscent = run.font.Size * family.GetCellAscent(fontStyle) / em;
			run.fontDescent = run.font.Size * family.GetCellDescent(fontStyle) / em;
			// Line height uses the unreduced size, so superscript and subscript keep the normal
			// line spacing.
			run.height = size * family.GetLineSpacing(fontStyle) / em;
			run.shift = (run.style & 8) != 0 ? -size / 3 : (run.style & 0x10) != 0 ? size / 6 : 0;
			// Ascent and descent include the shift, so a raised or lowered run makes room for
			// itself in the line.
			run.ascent = Math.Max(run.fontAscent - run.shift, size * family.GetCellAscent(fontStyle) / em);
			run.descent = Math.Max(run.fontDescent + run.shift, size * family.GetCellDescent(fontStyle) / em);
			// textColor wins when its alpha is nonzero; otherwise palette numbers 0-63 use the
			// default palette, and anything else is black.
			run.color = ti.textColor.A != 0 ? ti.textColor
				: ColorFromRef(ti.fontColor >= 0 && ti.fontColor < 64 ? (int)Tools.GetDefaultPaletteRGB(ti.fontColor) : 0);
			// Made once per run, so the second pass keeps the first brush; the colour does not
			// change with scale.
			if (run.brush == null)
			{
				run.brush = new SolidBrush(run.color);
			}
		}

		private Font GetFont(string name, float size, FontStyle style)
		{
			// The size is rounded the same way in the key and in the Font, so both stay equal.
			string key = name + "|" + Math.Round(size, 2) + "|" + (int)style;
			Font font;
			if (!fonts.TryGetValue(key, out font))
			{
				font = new Font(name ?? "", (float)Math.Round(size, 2), style, GraphicsUnit.Pixel);
				fonts[key] = font;
			}
			return font;
		}

		/// <summary>文字の送り幅（PDF はそのフォントの寸法、画面は GDI+ で測る）</summary>
		private float CharWidthOf(Font font, char c)
		{
			Dictionary<char, float> widths;
			if (!charWidths.TryGetValue(font, out widths))
			{
				widths = new Dictionary<char, float>();
				charWidths[font] = widths;
			}
			float width;
			if (!widths.TryGetValue(c, out width))
			{
				string s = c.ToString();
				// Each character is measured alone, so no kerning between neighbours enters widths
				// or line breaks.
				width = viewGraphics.GraphicsMode != 0 ? viewGraphics.GetTextSize(s, font)
					: viewGraphics.Graphics.MeasureString(s, font, PointF.Empty, typographic).Width;
				widths[c] = width;
			}
			return width;
		}

		/// <summary>パターンのドットを前景色、残りを背景色で塗ったテクスチャ（ページの原点に合わせる）</summary>
		private Brush PatternBrush(int pattern, Color foreColor, Color backColor)
		{
			// Example: dpiX 300 and PageZoom 96 give 300*96/9216 = 3.125, rounded to 3 pixels per
			// dot; it is at least 1.
			int dot = Math.Max(1, (int)Math.Round(dpiX * pageZoom / (96 * 96)));
			Bitmap bitmap = PatternBitmap(pattern, foreColor, backColor, dot);
			TextureBrush brush = new TextureBrush(bitmap, WrapMode.Tile);
			// Shifts the tiling to the page origin, so patterns in neighbouring cells line up.
			brush.TranslateTransform(offset.X, offset.Y);
			bitmap.Dispose();
			return brush;
		}

		private static Bitmap PatternBitmap(int pattern, Color foreColor, Color backColor, int dot)
		{
			Bitmap bitmap = new Bitmap(8 * dot, 8 * dot, PixelFormat.Format32bppArgb);
			for (int y = 0; y < bitmap.Height; y++)
			{
				for (int x = 0; x < bitmap.Width; x++)
				{
					// The 4-row pattern repeats to fill 8 rows. Row 0, column 0 reads bit 31, the
					// top bit; any pattern outside 2-18 gives only background.
					int row = (y / dot) % 4;
					bool fore = pattern >= 2 && pattern <= patterns.Length + 1
						&& ((patterns[pattern - 2] >> (24 - row * 8 + 7 - x / dot)) & 1) != 0;
					bitmap.SetPixel(x, y, fore ? foreColor : backColor);
				}
			}
			return bitmap;
		}

		/// <summary>a*x + b*y + c &gt;= 0 の側に多角形を切る（凸な領域で切るなら結果は正しい）</summary>
		private static PointF[] Cut(PointF[] polygon, double a, double b, double c)
		{
			List<PointF> result = new List<PointF>();
			for (int i = 0; i < polygon.Length; i++)
			{
				PointF p = polygon[i];
				PointF q = polygon[(i + 1) % polygon.Length];
				// Each edge keeps its start point when inside and adds the crossing point where
				// the sign changes.
				double fp = a * p.X + b * p.Y + c;
				double fq = a * q.X + b * q.Y + c;
				if (fp >= 0)
				{
					result.Add(p);
				}
				if ((fp >= 0) != (fq >= 0))
				{
					// Linear interpolation to where a*x + b*y + c is zero.
					double t = fp / (fp - fq);
					result.Add(new PointF((float)(p.X + (q.X - p.X) * t), (float)(p.Y + (q.Y - p.Y) * t)));
				}
			}
			return result.ToArray();
		}

		private static int Mix(int a, int b, float ratio)
		{
			// Example: 0 to 200 at ratio 0.25 gives 50.
			return (int)Math.Round(a + (b - a) * ratio);
		}

		private static PointF LeftNormal(Point a, Point b)
		{
			double dx = b.X - a.X;
			double dy = b.Y - a.Y;
			double length = Math.Sqrt(dx * dx + dy * dy);
			// The unit vector (-dy, dx); a zero-length edge gives an empty vector.
			return length == 0 ? PointF.Empty : new PointF((float)(-dy / length), (float)(dx / length));
		}

		private static Rectangle Bounds(Point[] pt)
		{
			Rectangle rc = new Rectangle(pt[0].X, pt[0].Y, pt[0].X, pt[0].Y);
			foreach (Point p in pt)
			{
				// Returns two corners (min in X,Y, max in Width,Height), not a size.
				rc = new Rectangle(Math.Min(rc.X, p.X), Math.Min(rc.Y, p.Y), Math.Max(rc.Width, p.X), Math.Max(rc.Height, p.Y));
			}
			return rc;
		}

		private PointF[] Shift(Point[] pt, int count)
		{
			PointF[] points = new PointF[count];
			for (int i = 0; i < count; i++)
			{
				// Moves each point by Offset and converts it to PointF.
				points[i] = new PointF(pt[i].X + offset.X, pt[i].Y + offset.Y);
			}
			return points;
		}

		private static Color ColorFromRef(int color)
		{
			return Color.FromArgb(color & 0xFF, (color >> 8) & 0xFF, (color >> 16) & 0xFF);
		}

		/// <summary>文字列の区間のフォントと寸法（ピクセル）</summary>
		private class TextRun
		{
			/// <summary>
			/// The run's source data; the fields below are refilled by SetRunFont on each pass.
			/// </summary>
			public TextInfo info;
			public Font font;
			public SolidBrush brush;
			public Color color;
			public int style;
			public int underLine;
			/// <summary>フォントの上端から基準線まで、基準線から下端まで</summary>
			public float fontAscent;
			public float fontDescent;
			/// <summary>行の中で占める基準線の上と下（上付き・下付きのずれを含む）</summary>
			public float ascent;
			public float descent;
			public float height;
			/// <summary>基準線のずれ（上付きは負）</summary>
			public float shift;

			public TextRun(TextInfo info)
			{
				this.info = info;
			}
		}

		/// <summary>1 行（縦書きは 1 列）</summary>
		private class TextLine
		{
			/// <summary>
			/// start and end give the characters of the line, end excluded. x is the line's offset
			/// inside the frame.
			/// </summary>
			public int start;
			public int end;
			public float x;
			public float width;
			public float ascent;
			public float height;
			public float columnWidth;
			public float columnHeight;

			public TextLine(int start)
			{
				this.start = start;
			}

			/// <summary>end で行を閉じ、幅と高さを決める（空の行は次の文字のフォント）</summary>
			public TextLine Close(int end, List<char> chars, List<int> runOf, List<TextRun> runs, Draw draw)
			{
				this.end = end;
				width = 0;
				float descent = 0;
				for (int i = start; i < end; i++)
				{
					TextRun run = runs[runOf[i]];
					width += draw.CharWidthOf(run.font, chars[i]);
					// Fields are kept with Math.Max, and a new TextLine starts at zero, so each
					// line takes the tallest run on it.
					ascent = Math.Max(ascent, run.ascent);
					descent = Math.Max(descent, run.descent);
					height = Math.Max(height, Math.Max(run.height, run.ascent + run.descent));
				}
				if (end == start)
				{
					// An empty line takes the run of the next character, or of the last character
					// when none follow; run 0 is used when there are no characters at all.
					TextRun run = runs[start < runOf.Count ? runOf[start] : runOf.Count > 0 ? runOf[runOf.Count - 1] : 0];
					ascent = run.ascent;
					height = run.height;
				}
				return this;
			}
		}
	}
}

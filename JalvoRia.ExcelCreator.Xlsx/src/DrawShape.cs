/*
 * Renders spreadsheet drawing shapes, including lines with arrowheads, onto a ViewGraphics through
 * the parent Draw object. Draw skips degenerate invisible shapes and picks the XLS or XLSX path
 * from the parent's file type. Each path turns the rectangle into an origin and a size, applies
 * the line arrow swaps, quarter-turn size swaps and flips, and then dispatches on the shape type
 * to a builder. Each builder lays out points in an unrotated local box starting at (0,0). The
 * builders pass those points to SegmentDraw, which positions them with GetAnglePoint and the shape
 * angle, then fills and strokes them. Both paths install the target graphics on the parent while
 * drawing and restore it afterwards.
 */
namespace JalvoRia.ExcelCreator.Xlsx
{
	using System;
	using System.Drawing;

	/// <summary>
	/// 図形描画クラス
	/// </summary>
	public class DrawShape
	{
		/// <summary>
		/// Parent renderer; every fill, stroke, arc and point helper used here is called on it, and
		/// its ViewGraphics property is where the output lands.
		/// </summary>
		private Draw draw;
		/// <summary>
		/// Approximation of pi; every degree-to-radian conversion in this class is written as
		/// degrees * 2 * dblPai / 360 or an equivalent form.
		/// </summary>
		private readonly double dblPai = 3.141592654;

		/// <summary>
		/// Keeps the parent Draw for all later rendering calls; nothing is drawn until Draw is
		/// invoked.
		/// </summary>
		public DrawShape(Draw parent)
		{
			draw = parent;
		}
		/// <summary>
		/// 図形の描画
		/// </summary>
		internal void Draw(ViewGraphics g, Rectangle rc, ShapeInfo shapeInfo, bool flg)
		{
			// In this code a Rectangle carries its far corner in Width and Height, so X == Width
			// means zero width. A zero-width or zero-height shape is dropped only when both line
			// colours are fully transparent. A vertical or horizontal line with a visible colour
			// still reaches the drawing code.
			if (rc.X == rc.Width || rc.Y == rc.Height)
			{
				if (shapeInfo.shapeLine.backColor.A == 0 && shapeInfo.shapeLine.foreColor.A == 0)
				{
					return;
				}
			}

			// Chooses the shape-type numbering by file type: xlsShapeType codes for XLS and
			// xlsxShapeType codes for everything else.
			if (draw.ExcelFileType == ExcelFileType.XLS)
			{
				XlsShapeDraw(g, rc, shapeInfo, flg);
				return;
			}
			XlsxShapeDraw(g, rc, shapeInfo, flg);
		}

		/// <summary>
		/// 図形固有のデータをもとに形状を描画する。
		/// </summary>
		private void XlsShapeDraw(ViewGraphics g, Rectangle rc, ShapeInfo shapeInfo, bool flg)
		{
			// The builders draw through draw.ViewGraphics rather than through g, so g is installed
			// here and the previous graphics is put back at the end.
			ViewGraphics viewGrp = draw.ViewGraphics;
			draw.ViewGraphics = g;

			// Normalizes the two corners into a top-left origin and a non-negative size. For
			// example, rc (X=100, Y=50, Width=20, Height=80) gives pos (20,50) and siz (80,30).
			Point pos = new Point(Math.Min(rc.X, rc.Width), Math.Min(rc.Y, rc.Height));
			Size siz = new Size(Math.Abs(rc.Width - rc.X), Math.Abs(rc.Height - rc.Y));

			// For this shape code, the normalized box is replaced by the raw signed one. In the
			// example above, pos becomes (100,50) and siz becomes (-80,30), so the line keeps its
			// start-to-end direction.
			if (shapeInfo.shapeType == 322)
			{
				// 直線の場合は変更前のサイズを使用します。
				pos.X = rc.X;
				pos.Y = rc.Y;
				siz.Width = rc.Width - rc.X;
				siz.Height = rc.Height - rc.Y;

				// The angle is read as a 16-bit signed value. For example, 65440 & 65535 cast to
				// short is 65440 - 65536 = -96. That lies in the -46..-135 band, so the start and
				// end arrow settings are exchanged.
				if (shapeInfo.angle >= 65177 && shapeInfo.angle <= 65535)
				{
					shapeInfo.angle = (short)(shapeInfo.angle & 65535);
					if ((shapeInfo.angle <= -46 && shapeInfo.angle >= -135) || (shapeInfo.angle <= -226 && shapeInfo.angle >= -315))
					{
						byte siz1 = shapeInfo.shapeLine.arrowSizeS;
						byte style1 = shapeInfo.shapeLine.arrowStyleS;

						shapeInfo.shapeLine.arrowSizeS = shapeInfo.shapeLine.arrowSizeE;
						shapeInfo.shapeLine.arrowStyleS = shapeInfo.shapeLine.arrowStyleE;
						shapeInfo.shapeLine.arrowSizeE = siz1;
						shapeInfo.shapeLine.arrowStyleE = style1;
					}
				}
			}

			// 図形の定義点を回転させるために高さ、幅を交換
			if (!flg)
			{
				// For angles in a quarter-turn band, the builders' local box must be the size of
				// the shape before rotation. Width and height are therefore swapped around the
				// same centre. With flg set, this step is skipped and the box is used as given.
				if ((shapeInfo.angle >= 45 && shapeInfo.angle <= 134)
					|| (shapeInfo.angle >= 225 && shapeInfo.angle <= 314)
					|| (shapeInfo.angle <= -46 && shapeInfo.angle >= -135)
					|| (shapeInfo.angle <= -226 && shapeInfo.angle >= -315))
				{
					// Keeps the centre fixed while swapping. With width 100 and height 40, pos
					// moves by (+30,-30) and the new 40x100 box has the same centre (x+50, y+20).
					pos.X += siz.Width / 2 - siz.Height / 2;
					pos.Y += siz.Height / 2 - siz.Width / 2;

					int temp = siz.Width;
					siz.Width = siz.Height;
					siz.Height = temp;
				}
			}

			// 図形の描画
			switch ((xlsShapeType)shapeInfo.shapeType)
			{
				// Shape codes not listed draw nothing, but the saved graphics is still restored
				// below.
				default:
					break;
				case xlsShapeType.SHAPE_LINE:					// 直線
					XlsLineDraw(pos, siz, shapeInfo);
					break;
				// A free line is drawn as a rectangle over its bounding box after its fill style
				// is set to 0xFF.
				case xlsShapeType.SHAPE_FREE:					// フリーライン →矩形
					shapeInfo.shapeFill.style = 0xFF;
					QuadrangleDraw(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_RECTANGLE:				// 矩形
				case xlsShapeType.SHAPE_TEXTBOX:				// 矩形 テキストボックス
					QuadrangleDraw(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_PARANTHESIS:			// 角丸四角
					CornerQuadrangle(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_PARALLELOGRAM:			// 平行四辺形
					Parallelogram(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_TRAPEZOID:				// 台形
					Trapezoid(pos, siz, shapeInfo, false);
					break;
				case xlsShapeType.SHAPE_DIAMOND:				// ダイヤ
					Rhombic(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_OCTAGON:				// 八角形
					Octagon(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_TRIANGLE:				// 二等辺三角
					IsoscelesTriangle(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_RIGHTTRIANGLE:			// 直角三角
					RightTriangle(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_OVAL:					// 楕円
					Ellipse(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_REGPOLYGNON:			// 正六角
					Hexagon(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_CROSS:					// 十字
					CrissCross(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_ISOSPENTAGON:			// 五角形
					Pentagonal(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_CYLINDER:				// シリンダ
					Cylinder(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_PRISM:					// 角柱
					Rectangular(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_FRMAME:					// 額縁
					PictureFrame(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_MEMO:					// メモ
					Memo(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_BRACKET_IN_OUT:			// 両中カッコ
					Brackets(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_BRACE_IN_OUT:			// 両中括弧
					CurlyBrace(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_PCRIB:					// かぎ型
					Broach(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_BRACKET_LEFT:			// 左中カッコ
					LeftBrackets(pos, siz, shapeInfo);
					break;
				case xlsShapeType.SHAPE_BRACKET_RIGHT:			// 右中カッコ
					RightBrackets(pos, siz, shapeInfo);
					break;
			}

			// Restores the graphics saved on entry. The restore is not in a finally block, so it
			// is reached only when drawing returns normally.
			draw.ViewGraphics = viewGrp;
		}
		/// <summary>
		/// 図形固有のデータをもとに形状を描画する。
		/// </summary>
		private void XlsxShapeDraw(ViewGraphics g, Rectangle rc, ShapeInfo shapeInfo, bool flg)
		{
			// As in the XLS path, the parent's graphics is swapped to g for the duration of the
			// dispatch.
			ViewGraphics viewGrp = draw.ViewGraphics;
			draw.ViewGraphics = g;

			Point pos = new Point(Math.Min(rc.X, rc.Width), Math.Min(rc.Y, rc.Height));
			Size siz = new Size(Math.Abs(rc.Width - rc.X), Math.Abs(rc.Height - rc.Y));
			
			// Lines other than drawType 3 keep the raw signed start and size, so their direction
			// survives. drawType 3 lines keep the normalized box and are oriented by the flip
			// logic further down.
			if( shapeInfo.shapeType == (short)(xlsxShapeType.SHAPE_LINE) && shapeInfo.drawType != 3)
			{
				// 直線の場合は変更前のサイズを使用します。
				pos.X = rc.X;
				pos.Y = rc.Y;
				siz.Width = rc.Width - rc.X;
				siz.Height = rc.Height - rc.Y;

				if( shapeInfo.angle <= 65535 )
				{
					// Takes the low 16 bits as a signed angle and reduces it into -359..359. For
					// example, 65436 gives -100, which is in the -46..-135 band, so the arrows
					// swap unless flg is set.
					int angle = (short)(shapeInfo.angle & 65535);
					angle %= 360;
					// Unlike the XLS path, this swap also depends on flg. It mutates the arrow
					// fields that the line drawer reads later.
					if ( !flg && ( (angle <= -46 && angle >= -135) || (angle <= -226 && angle >= -315) ) )
					{
						byte size1 = shapeInfo.shapeLine.arrowSizeS;
						byte style1 = shapeInfo.shapeLine.arrowStyleS;

						shapeInfo.shapeLine.arrowSizeS = shapeInfo.shapeLine.arrowSizeE;
						shapeInfo.shapeLine.arrowStyleS = shapeInfo.shapeLine.arrowStyleE;
						shapeInfo.shapeLine.arrowSizeE = size1;
						shapeInfo.shapeLine.arrowStyleE = style1;
					}
				}
			}

			// 図形の定義点を回転させるために高さ、幅を交換
			if (!flg)
			{
				// Normalizes the angle into 0..359. For example, -30 becomes 330 and 400 becomes
				// 40.
				int angle = shapeInfo.angle;
				angle %= 360;
				if( angle < 0 ) angle += 360;
				// A drawType 3 line keeps its box size and is instead reoriented: its start moves
				// to another corner and the matching size component is negated, so the line runs
				// along the other diagonal.
				if( shapeInfo.shapeType == (short)(xlsxShapeType.SHAPE_LINE) && shapeInfo.drawType == 3 )
				{
					// In the 45..134 band with equal flip flags, the start moves to the rc.Width
					// side and the width is negated. The line then runs from the top of that side
					// back across the box.
					if( angle >= 45 && angle <= 134 && shapeInfo.flipH == shapeInfo.flipV )
					{
						pos.X = rc.Width;
						siz.Width = siz.Width * (-1);
					}
					else if( angle >= 135 && angle <= 224 )
					{
						// In the 135..224 band, the start moves to the far corner and both size
						// components are negated. The line is reversed end for end and keeps the
						// same endpoints.
						pos.X = rc.Width;
						pos.Y = rc.Height;
						siz.Width = siz.Width * (-1);
						siz.Height = siz.Height * (-1);
					}
					else if( angle >= 225 && angle <= 314 )
					{
						// In the 225..314 band, equal flip flags mirror only vertically. Unequal
						// flags reverse both axes, the same as the half-turn case.
						if( shapeInfo.flipH == shapeInfo.flipV )
						{
							pos.Y = rc.Height;
							siz.Height = siz.Height * (-1);
						}
						else
						{
							pos.X = rc.Width;
							pos.Y = rc.Height;
							siz.Width = siz.Width * (-1);
							siz.Height = siz.Height * (-1);
						}
					}
					// 上下左右のフリップ計算
					if( (angle >= 135 && angle <= 224) || (angle >= 315 || angle <= 44) )
					{
						// In the half-turn band and in the band near zero, each flip flag mirrors
						// its own axis. Mirroring moves the start by the size and negates the
						// size. For example, pos.X 10 with width 50 becomes pos.X 60 with width
						// -50.
						if( shapeInfo.flipH )
						{
							pos.X = pos.X + siz.Width;
							siz.Width = siz.Width * (-1);
						}
						if( shapeInfo.flipV )
						{
							pos.Y = pos.Y + siz.Height;
							siz.Height = siz.Height * (-1);
						}
					}
					else if( shapeInfo.flipH && shapeInfo.flipV )
					{
						// In the quarter-turn bands, the flags take effect only when both are set,
						// and then both axes are mirrored together.
						pos.X = pos.X + siz.Width;
						siz.Width = siz.Width * (-1);
						pos.Y = pos.Y + siz.Height;
						siz.Height = siz.Height * (-1);
					}
				}
				else
				{
					// Same quarter-turn width/height swap around the centre as the XLS path, for
					// every shape except drawType 3 lines.
					if ((angle >= 45 && angle <= 134)
						|| (angle >= 225 && angle <= 314))
					{
						pos.X += siz.Width / 2 - siz.Height / 2;
						pos.Y += siz.Height / 2 - siz.Width / 2;

						int temp = siz.Width;
						siz.Width = siz.Height;
						siz.Height = temp;
					}
					// 上下左右のフリップ計算
					if (shapeInfo.flipH)
					{
						// Non-line shapes reach this point with a non-negative size from Math.Abs
						// and the swap, so in practice flipH only mirrors lines here. The same
						// holds for flipV below.
						if (siz.Width < 0 || shapeInfo.shapeType == (short)(xlsxShapeType.SHAPE_LINE))
						{
							pos.X = pos.X + siz.Width;
							siz.Width = siz.Width * (-1);
						}
					}
					if (shapeInfo.flipV)
					{
						if (siz.Height < 0 || shapeInfo.shapeType == (short)(xlsxShapeType.SHAPE_LINE))
						{
							pos.Y = pos.Y + siz.Height;
							siz.Height = siz.Height * (-1);
						}
					}
				}
			}

			// 図形の描画
			switch ((xlsxShapeType)shapeInfo.shapeType)
			{
				// Unlisted XLSX shape codes draw nothing; the graphics is still restored after the
				// switch.
				default:
					break;
				case xlsxShapeType.SHAPE_LINE:					// 直線
					XlsxLineDraw(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_RECTANGLE1:			// 矩形
					QuadrangleDraw(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_ROUNDRECTANGLE:		// 角丸四角
					CornerQuadrangle(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_PARALLELOGRAM:			// 平行四辺形
					Parallelogram(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_TRAPEZOID:				// 台形
					Trapezoid(pos, siz, shapeInfo, true);
					break;
				case xlsxShapeType.SHAPE_DIAMOND:				// ダイヤ
					Rhombic(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_OCTAGON:				// 八角形
					Octagon(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_TRIANGLE:				// 二等辺三角
					IsoscelesTriangle(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_RIGHTTRIANGLE:			// 直角三角
					RightTriangle(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_ELLIPSE:				// 楕円
					Ellipse(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_HEXAGON:				// 正六角
					Hexagon(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_PLUS:					// 十字
					CrissCross(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_PENTAGON:				// 五角形
					Pentagonal(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_CAN:					// シリンダ
					Cylinder(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_CUBE:					// 角柱
					Rectangular(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_BEVEL:					// 額縁
					PictureFrame(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_FOLDEDCORNER:			// メモ
					Memo(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_BRACKETPAIR:			// 両中カッコ
					Brackets(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_BRACEPAIR:				// 両中括弧
					CurlyBrace(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_PLAQUE:				// かぎ型
					Broach(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_LEFTBRACKET:			// 左中カッコ
					LeftBrackets(pos, siz, shapeInfo);
					break;
				case xlsxShapeType.SHAPE_RIGHTBRACKET:			// 右中カッコ
					RightBrackets(pos, siz, shapeInfo);
					break;
				// A free line is drawn as a rectangle over its box after its fill style is set to
				// 0xFF, matching the XLS path.
				case xlsxShapeType.SHAPE_FREE:					// フリーライン →矩形
					shapeInfo.shapeFill.style = 0xFF;
					QuadrangleDraw(pos, siz, shapeInfo);
					break;
			}

			draw.ViewGraphics = viewGrp;
		}

		/// <summary>
		/// 重なるポイントを絞り込みます
		/// </summary>
		private void PointCheck(Point[] pt, ref int count)
		{
			// Removes consecutive duplicate points in place by shifting the tail down and lowering
			// count. The loop stops at count - 2, so the last point is never compared with its
			// predecessor and is always kept. This preserves a closing point equal to the first.
			for (int i = 0; i < count - 2; i++)
			{
				// Only exact neighbours are merged. Equal points that are not adjacent stay.
				if (pt[i].X == pt[i + 1].X && pt[i].Y == pt[i + 1].Y)
				{
					for (int j = i; j < count - 1; j++)
					{
						pt[j] = pt[j + 1];
					}
					count -= 1;
					// After the shift, the same index is checked again, because the point moved
					// into it may also be a duplicate. For example, [A,A,B,C] becomes [A,B,C] with
					// count 3.
					i--;
				}
			}
		}

		/// <summary>
		/// 回転した位置情報を返します
		/// </summary>
		private Point GetAnglePoint(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			// With angle 0 the origin is returned unchanged, so unrotated shapes are drawn at pos.
			Point newPos = pos;

			if (shapeInfo.angle != 0)
			{
				// pt[0] is the box centre relative to its corner and pt[1] is the corner itself.
				// GetRadian supplies their direction, and the shape angle in radians is added to
				// it.
				Point[] pt = new Point[2];
				pt[0].X = siz.Width / 2;
				pt[0].Y = siz.Height / 2;
				pt[1].X = 0;
				pt[1].Y = 0;
				double angle = draw.GetRadian(pt, 0) + shapeInfo.angle * 2 * dblPai / 360;
				// Half the box diagonal, rounded. For a 60x80 box the centre offset is (30,40),
				// and sqrt(900 + 1600) + 0.5 truncates to 50.
				int work2 = (int)(Math.Sqrt(Math.Abs(pt[0].X * pt[0].X) + Math.Abs(pt[0].Y * pt[0].Y)) + 0.5);
				// Result is the centre plus a vector of that length in the rotated direction.
				// SegmentDraw passes it to PolyOffset together with the angle as the offset for
				// the shape's points.
				newPos.X = (int)(Math.Cos(angle) * work2) + pt[0].X + pos.X;
				newPos.Y = (int)(Math.Sin(angle) * work2) + pt[0].Y + pos.Y;
			}

			return newPos;
		}

		/// <summary>
		/// 矢じりの描画ルーチン
		/// </summary>
		private void ArrowHead(ShapeInfo shapeInfo, Point[] pt, int pos1, int pos2, double angle, bool flg)
		{
			// Pi here is 180 * dblPai / 360, a quarter turn. It is used to step sideways from the
			// arrow axis to the head's corners.
			double Pi = 180 * dblPai / 360, angle2;

			angle2 = angle;
			// A start arrow points against the line's direction, so its axis is turned by half a
			// turn (2 * Pi).
			if (!flg) angle2 += Pi * 2;

			Point[] ptArrow = new Point[5];

			// pt[1] is the tip and pt[0] is the base point on the shaft. pos1 is the head length
			// and pos2 is its full width. Only the low four bits of the style byte choose the
			// head.
			int arrowType = (flg ? shapeInfo.shapeLine.arrowStyleE : shapeInfo.shapeLine.arrowStyleS);
			switch ((ArrowType)(arrowType & 0x0F))
			{
				default:
					break;
				case ArrowType.None:
					break;
				case ArrowType.Flat:
					// The two base corners lie half the width to either side of the base point.
					// The polygon is corner, tip, corner and base, with 4 points.
					ptArrow[0] = new Point((int)(Math.Cos(angle2 - Pi) * pos2 / 2) + pt[0].X, (int)(Math.Sin(angle2 - Pi) * pos2 / 2) + pt[0].Y);
					ptArrow[2] = new Point((int)(Math.Cos(angle2 + Pi) * pos2 / 2) + pt[0].X, (int)(Math.Sin(angle2 + Pi) * pos2 / 2) + pt[0].Y);
					ptArrow[1] = pt[1];
					ptArrow[3] = pt[0];
					draw.PolygonEx(ptArrow, 4, shapeInfo.shapeLine.style & 0x07f0000, shapeInfo.shapeLine.foreColor, shapeInfo.shapeLine.backColor);
					break;
				case ArrowType.OpenArrow:
					// Same corners as the flat head, but only corner, tip and corner are stroked,
					// as an open V with 3 points. The line style is masked and combined with 0x09.
					ptArrow[0] = new Point((int)(Math.Cos(angle2 - Pi) * pos2 / 2) + pt[0].X, (int)(Math.Sin(angle2 - Pi) * pos2 / 2) + pt[0].Y);
					ptArrow[2] = new Point((int)(Math.Cos(angle2 + Pi) * pos2 / 2) + pt[0].X, (int)(Math.Sin(angle2 + Pi) * pos2 / 2) + pt[0].Y);
					ptArrow[1] = pt[1];
					ptArrow[3] = pt[0];
					draw.PolylineEx(ptArrow, 3, shapeInfo.shapeLine.width, (shapeInfo.shapeLine.style & 0x3f00) | 0x09, shapeInfo.shapeLine.foreColor, shapeInfo.shapeLine.backColor, null);
					break;
				case ArrowType.Stealth:
					// A stealth head adds a notch a third of the head length along the axis from
					// the base point. The polygon is closed back to the first corner.
					ptArrow[0] = new Point((int)(Math.Cos(angle2 - Pi) * pos2 / 2) + pt[0].X, (int)(Math.Sin(angle2 - Pi) * pos2 / 2) + pt[0].Y);
					ptArrow[2] = new Point((int)(Math.Cos(angle2 + Pi) * pos2 / 2) + pt[0].X, (int)(Math.Sin(angle2 + Pi) * pos2 / 2) + pt[0].Y);
					ptArrow[3] = new Point((int)(Math.Cos(angle2) * pos1 / 3) + pt[0].X, (int)(Math.Sin(angle2) * pos1 / 3) + pt[0].Y);
					ptArrow[1] = pt[1];
					ptArrow[4] = ptArrow[0];
					draw.PolygonEx(ptArrow, 5, shapeInfo.shapeLine.style & 0x07f0000, shapeInfo.shapeLine.foreColor, shapeInfo.shapeLine.backColor);
					break;
				case ArrowType.Diamond:
					// A diamond is centred on the tip: the side points are half the width across,
					// and the front and back points are half the length along the axis.
					ptArrow[0] = new Point((int)(Math.Cos(angle2 - Pi) * pos2 / 2) + pt[1].X, (int)(Math.Sin(angle2 - Pi) * pos2 / 2) + pt[1].Y);
					ptArrow[1] = new Point((int)(Math.Cos(angle2) * pos1 / 2) + pt[1].X, (int)(Math.Sin(angle2) * pos1 / 2) + pt[1].Y);
					ptArrow[2] = new Point((int)(Math.Cos(angle2 + Pi) * pos2 / 2) + pt[1].X, (int)(Math.Sin(angle2 + Pi) * pos2 / 2) + pt[1].Y);
					ptArrow[3] = new Point(pt[1].X - (int)(Math.Cos(angle2) * pos1 / 2), pt[1].Y - (int)(Math.Sin(angle2) * pos1 / 2));
					ptArrow[4] = ptArrow[0];
					draw.PolygonEx(ptArrow, 5, shapeInfo.shapeLine.style & 0x07f0000, shapeInfo.shapeLine.foreColor, shapeInfo.shapeLine.backColor);
					break;
				case ArrowType.Oval:
					int count = 0;
					Point[] ptOther = new Point[80];
					// An ellipse pos1 by pos2 is built around the tip. As in Draw, the Rectangle's
					// Width and Height hold the far corner. Duplicate arc points are removed
					// before filling.
					draw.MakeCircleArc(ptOther, new Rectangle(pt[1].X - pos1 / 2, pt[1].Y - pos2 / 2, pt[1].X + pos1 / 2, pt[1].Y + pos2 / 2), ref count, 0, 360);
					PointCheck(ptOther, ref count);
					draw.PolygonEx(ptOther, count, shapeInfo.shapeLine.style & 0x07f0000, shapeInfo.shapeLine.foreColor, shapeInfo.shapeLine.backColor);
					break;
			}
		}

		/// <summary>
		/// 矢じりの位置を計算
		/// </summary>
		private void GetArrowPos(byte ArrowSize, int nWidth, ref double pos)
		{
			// The case is chosen from a size byte that has already been masked by the caller. Any
			// value not listed takes the smallest formula. Each formula grows linearly with line
			// width and has a floor.
			switch (ArrowSize)
			{
				case (byte)ArrowType.LargeLong:							//	Large-large
				case (byte)0x40:
					// For example, a width of 25400 gives 23.88 + 10.41 * 2 = 44.70, above the
					// floor of 31. A width of 0 gives 23.88, which is raised to 31.
					pos = 23.88 + 10.41 * nWidth / 12700;
					if (pos < 31) pos = 31;
					break;
				case (byte)ArrowType.BigShort:							//	Big-large
				case (byte)0x80:
					pos = 32.55 + 18.74 * nWidth / 12700;
					if (pos < 46) pos = 46;
					break;
				default:												//	Small-Small
					pos = 15.6 + 6.24 * nWidth / 12700;
					if (pos < 19) pos = 19;
					break;
			}
		}

		/// <summary>
		/// 直線の描画
		/// </summary>
		private void XlsLineDraw(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			// 直線の適正化
			Point[] pt = new Point[2];
			// pt holds the line's start and end. For a signed size from the line path, the end can
			// lie left of or above the start.
			pt[0].X = pos.X;
			pt[0].Y = pos.Y;
			pt[1].X = pos.X + siz.Width;
			pt[1].Y = pos.Y + siz.Height;

			Point[] pt2 = new Point[2];
			Point[] pt3 = new Point[2];

			// angle is used as the direction from pt[0] to pt[1]. Start arrow bases are placed
			// siz1S along it from the start, and end arrow bases at work - siz1E from the start.
			// work is the truncated line length.
			double angle = draw.GetRadian(pt, 0);
			int width = Math.Abs(pt[0].X - pt[1].X);
			int height = Math.Abs(pt[0].Y - pt[1].Y);
			int work = (int)Math.Sqrt(width * width + height * height);
			// Negative angles from -1 to -359 are made positive. Values at or beyond -360 stay
			// negative and leave the line unrotated.
			int angle2 = shapeInfo.angle;
			if (angle2 < 0 && angle2 > -360) angle2 = -angle2;
			if (angle2 > 0)
			{
				Point ptCenter = new Point((pt[0].X + pt[1].X) / 2, (pt[0].Y + pt[1].Y) / 2);
				// Rotates both ends about the midpoint by angle2 degrees, keeping half the length.
				// (angle2 * 2 + 360) * dblPai / 360 is angle2 in radians plus a half turn. For a
				// horizontal line (0,0)-(100,0) with direction 0 and angle2 90, the ends become
				// (50,-50) and (50,50).
				pt[0].X = (int)(Math.Cos(angle + (angle2 * 2 + 360) * dblPai / 360) * (work / 2) + ptCenter.X);
				pt[0].Y = (int)(Math.Sin(angle + (angle2 * 2 + 360) * dblPai / 360) * (work / 2) + ptCenter.Y);
				pt[1].X = (int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work / 2) + ptCenter.X);
				pt[1].Y = (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work / 2) + ptCenter.Y);
			}

			// 始点の矢じり描画
			if (shapeInfo.shapeLine.arrowStyleS != 0)
			{
				double siz1S = 0, siz2S = 0;
				// The start size byte is masked twice. The 0xc0 bits give the head length (siz1S)
				// and the 0x30 bits give its width (siz2S), each through GetArrowPos.
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeS & 0xc0), shapeInfo.shapeLine.width, ref siz1S);
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeS & 0x30), shapeInfo.shapeLine.width, ref siz2S);
				// Both sizes are multiplied by 12700.0 / 300 * 72, which is 3048, truncated to
				// uint, and then passed through ConvertValue.
				siz1S = draw.ConvertValue((uint)(siz1S * 12700.0 / 300 * 72));
				siz2S = draw.ConvertValue((uint)(siz2S * 12700.0 / 300 * 72));

				if (angle2 > 0)
				{
					// For a rotated line, the base point is measured from the rotated start along
					// the rotated direction. The unrotated branch below uses pos, which equals
					// pt[0] there.
					pt2[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * siz1S) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * siz1S) + pt[0].Y);
					pt2[1] = pt[0];
					ArrowHead(shapeInfo, pt2, (int)siz1S, (int)siz2S, angle + angle2 * 2 * dblPai / 360, false);
				}
				else
				{
					pt2[0] = new Point((int)(Math.Cos(angle) * siz1S) + pos.X, (int)(Math.Sin(angle) * siz1S) + pos.Y);
					pt2[1] = pt[0];
					ArrowHead(shapeInfo, pt2, (int)siz1S, (int)siz2S, angle, false);
				}

				switch ((ArrowType)(shapeInfo.shapeLine.arrowStyleS & 0x0f))
				{
					default:
						pt3[0] = pt[0];
						break;
					case ArrowType.Flat:
						// The shaft is trimmed so it does not run through the head. A flat head
						// stops the shaft 3 units short of its base so the two overlap. An open
						// head stops it at two thirds of the head length. Other heads leave the
						// shaft reaching the endpoint.
						if (angle2 > 0) pt3[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (siz1S - 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (siz1S - 3)) + pt[0].Y);
						else pt3[0] = new Point((int)(Math.Cos(angle) * (siz1S - 3)) + pos.X, (int)(Math.Sin(angle) * (siz1S - 3)) + pos.Y);
						break;
					case ArrowType.OpenArrow:
						if (angle2 > 0) pt3[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (siz1S * 2.0 / 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (siz1S * 2.0 / 3)) + pt[0].Y);
						else pt3[0] = new Point((int)(Math.Cos(angle) * (siz1S * 2.0 / 3)) + pos.X, (int)(Math.Sin(angle) * (siz1S * 2.0 / 3)) + pos.Y);
						break;
				}
			}
			else
			{
				pt3[0] = pt[0];
			}

			// 終端の矢じり描画
			if (shapeInfo.shapeLine.arrowStyleE != 0)
			{
				double siz1E = 0, siz2E = 0;
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeE & 0xc0), shapeInfo.shapeLine.width, ref siz1E);
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeE & 0x30), shapeInfo.shapeLine.width, ref siz2E);
				siz1E = draw.ConvertValue((uint)(siz1E * 12700.0 / 300 * 72));
				siz2E = draw.ConvertValue((uint)(siz2E * 12700.0 / 300 * 72));

				if (angle2 > 0)
				{
					// The end arrow base is work - siz1E along the line from the start, so the
					// head ends at the end point.
					pt2[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work - siz1E)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work - siz1E)) + pt[0].Y);
					pt2[1] = pt[1];
					ArrowHead(shapeInfo, pt2, (int)siz1E, (int)siz2E, angle + angle2 * 2 * dblPai / 360, true);
				}
				else
				{
					pt2[0] = new Point((int)(Math.Cos(angle) * (work - siz1E)) + pos.X, (int)(Math.Sin(angle) * (work - siz1E)) + pos.Y);
					pt2[1] = pt[1];
					ArrowHead(shapeInfo, pt2, (int)siz1E, (int)siz2E, angle, true);
				}

				switch ((ArrowType)(shapeInfo.shapeLine.arrowStyleE & 0x0f))
				{
					default:
						pt3[1] = pt[1];
						break;
					case ArrowType.Flat:
						// The end of the shaft is trimmed like the start: 3 units into a flat
						// head, or at two thirds of an open head's length back from the tip.
						if (angle2 > 0) pt3[1] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work - siz1E + 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work - siz1E + 3)) + pt[0].Y);
						else pt3[1] = new Point((int)(Math.Cos(angle) * (work - siz1E + 3)) + pos.X, (int)(Math.Sin(angle) * (work - siz1E + 3)) + pos.Y);
						break;
					case ArrowType.OpenArrow:
						if (angle2 > 0) pt3[1] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work - siz1E * 2.0 / 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work - siz1E * 2.0 / 3)) + pt[0].Y);
						else pt3[1] = new Point((int)(Math.Cos(angle) * (work - siz1E * 2.0 / 3)) + pos.X, (int)(Math.Sin(angle) * (work - siz1E * 2.0 / 3)) + pos.Y);
						break;
				}
			}
			else
			{
				pt3[1] = pt[1];
			}
			// The shaft is stroked only when the low four bits of the line style are non-zero.
			// Arrowheads have already been drawn either way.
			if ((shapeInfo.shapeLine.style & 0x0f) != 0)
				draw.PolylineEx(pt3, 2, shapeInfo.shapeLine.width, shapeInfo.shapeLine.style, shapeInfo.shapeLine.foreColor, shapeInfo.shapeLine.backColor, null);
		}




		/// <summary>
		/// 直線の描画
		/// </summary>
		private void XlsxLineDraw(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			// 直線の適正化
			Point[] pt = new Point[2];
			pt[0].X = pos.X;
			pt[0].Y = pos.Y;
			pt[1].X = pos.X + siz.Width;
			pt[1].Y = pos.Y + siz.Height;

			Point[] pt2 = new Point[2];
			Point[] pt3 = new Point[2];

			// Same geometry as XlsLineDraw, except that the angle is normalized and negative
			// rotations are kept, because the test below is != 0 rather than > 0.
			double angle = draw.GetRadian(pt, 0);
			int width = Math.Abs(pt[0].X - pt[1].X);
			int height = Math.Abs(pt[0].Y - pt[1].Y);
			int work = (int)Math.Sqrt(width * width + height * height);
			int angle2 = shapeInfo.angle;
			// The angle is normalized to 0..359. For example, -30 becomes 330.
			angle2 %= 360;
			if( angle2 < 0 ) angle2 += 360;
			if( shapeInfo.drawType == 3 )
			{
				// For drawType 3, the box has already been reoriented, so only the remainder
				// within a quarter turn is applied, mapped into -45..44. For example, 100 gives 10
				// and 60 gives -30.
				angle2 %= 90;
				if( angle2 >= 45 ) angle2 -= 90;
			}
			// Rotates both ends about the midpoint by angle2 degrees, as in XlsLineDraw. A
			// negative angle2 turns the other way.
			if (angle2 != 0)
			{
				Point ptCenter = new Point((pt[0].X + pt[1].X) / 2, (pt[0].Y + pt[1].Y) / 2);
				pt[0].X = (int)(Math.Cos(angle + (angle2 * 2 + 360) * dblPai / 360) * (work / 2) + ptCenter.X);
				pt[0].Y = (int)(Math.Sin(angle + (angle2 * 2 + 360) * dblPai / 360) * (work / 2) + ptCenter.Y);
				pt[1].X = (int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work / 2) + ptCenter.X);
				pt[1].Y = (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work / 2) + ptCenter.Y);
			}

			// 始点の矢じり描画
			if (shapeInfo.shapeLine.arrowStyleS != 0)
			{
				double siz1S = 0, siz2S = 0;
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeS & 0xc0), shapeInfo.shapeLine.width, ref siz1S);
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeS & 0x30), shapeInfo.shapeLine.width, ref siz2S);
				siz1S = draw.ConvertValue((uint)(siz1S * 12700.0 / 300 * 72));
				siz2S = draw.ConvertValue((uint)(siz2S * 12700.0 / 300 * 72));
				
				if (angle2 != 0)
				{
					pt2[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * siz1S) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * siz1S) + pt[0].Y);
					pt2[1] = pt[0];
					ArrowHead(shapeInfo, pt2, (int)siz1S, (int)siz2S, angle + angle2 * 2 * dblPai / 360, false);
				}
				else
				{
					pt2[0] = new Point((int)(Math.Cos(angle) * siz1S) + pos.X, (int)(Math.Sin(angle) * siz1S) + pos.Y);
					pt2[1] = pt[0];
					ArrowHead(shapeInfo, pt2, (int)siz1S, (int)siz2S, angle, false);
				}

				switch ((ArrowType)(shapeInfo.shapeLine.arrowStyleS & 0x0f))
				{
					default:
						pt3[0] = pt[0];
						break;
					case ArrowType.Flat:
						if (angle2 != 0) pt3[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (siz1S - 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (siz1S - 3)) + pt[0].Y);
						else pt3[0] = new Point((int)(Math.Cos(angle) * (siz1S - 3)) + pos.X, (int)(Math.Sin(angle) * (siz1S - 3)) + pos.Y);
						break;
					case ArrowType.OpenArrow:
						if (angle2 != 0) pt3[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (siz1S * 2.0 / 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (siz1S * 2.0 / 3)) + pt[0].Y);
						else pt3[0] = new Point((int)(Math.Cos(angle) * (siz1S * 2.0 / 3)) + pos.X, (int)(Math.Sin(angle) * (siz1S * 2.0 / 3)) + pos.Y);
						break;
				}
			}
			else
			{
				pt3[0] = pt[0];
			}

			// 終端の矢じり描画
			if (shapeInfo.shapeLine.arrowStyleE != 0)
			{
				double siz1E = 0, siz2E = 0;
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeE & 0xc0), shapeInfo.shapeLine.width, ref siz1E);
				GetArrowPos((byte)(shapeInfo.shapeLine.arrowSizeE & 0x30), shapeInfo.shapeLine.width, ref siz2E);
				siz1E = draw.ConvertValue((uint)(siz1E * 12700.0 / 300 * 72));
				siz2E = draw.ConvertValue((uint)(siz2E * 12700.0 / 300 * 72));

				if (angle2 != 0)
				{
					pt2[0] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work - siz1E)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work - siz1E)) + pt[0].Y);
					pt2[1] = pt[1];
					ArrowHead(shapeInfo, pt2, (int)siz1E, (int)siz2E, angle + angle2 * 2 * dblPai / 360, true);
				}
				else
				{
					pt2[0] = new Point((int)(Math.Cos(angle) * (work - siz1E)) + pos.X, (int)(Math.Sin(angle) * (work - siz1E)) + pos.Y);
					pt2[1] = pt[1];
					ArrowHead(shapeInfo, pt2, (int)siz1E, (int)siz2E, angle, true);
				}

				switch ((ArrowType)(shapeInfo.shapeLine.arrowStyleE & 0x0f))
				{
					default:
						pt3[1] = pt[1];
						break;
					case ArrowType.Flat:
						if (angle2 != 0) pt3[1] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work - siz1E + 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work - siz1E + 3)) + pt[0].Y);
						else pt3[1] = new Point((int)(Math.Cos(angle) * (work - siz1E + 3)) + pos.X, (int)(Math.Sin(angle) * (work - siz1E + 3)) + pos.Y);
						break;
					case ArrowType.OpenArrow:
						if (angle2 != 0) pt3[1] = new Point((int)(Math.Cos(angle + angle2 * 2 * dblPai / 360) * (work - siz1E * 2.0 / 3)) + pt[0].X, (int)(Math.Sin(angle + angle2 * 2 * dblPai / 360) * (work - siz1E * 2.0 / 3)) + pt[0].Y);
						else pt3[1] = new Point((int)(Math.Cos(angle) * (work - siz1E * 2.0 / 3)) + pos.X, (int)(Math.Sin(angle) * (work - siz1E * 2.0 / 3)) + pos.Y);
						break;
				}
			}
			else
			{
				pt3[1] = pt[1];
			}
			// Shaft stroke is skipped when the low four bits of the line style are zero, as in the
			// XLS line path.
			if ((shapeInfo.shapeLine.style & 0x0f) != 0)
				draw.PolylineEx(pt3, 2, shapeInfo.shapeLine.width, shapeInfo.shapeLine.style, shapeInfo.shapeLine.foreColor, shapeInfo.shapeLine.backColor, null);
		}




		/// <summary>
		/// 囲み線を描く
		/// </summary>
		private void SegmentDraw(Point pos, Size siz, Point[] pto, int cnt, ShapeInfo shapeInfo, byte mode, int per)
		{
			int i;
			// The points are copied first, so the PolyOffset step does not touch the caller's
			// array. Several builders reuse one array for both a fill call and an outline call.
			Point[] pt = new Point[cnt];
			for (i = 0; i < cnt; i++) pt[i] = pto[i];

			// Every builder's points are local to a (0,0) box. They are moved by the rotated
			// origin and the shape angle before drawing.
			Point sft = GetAnglePoint(pos, siz, shapeInfo);

			draw.PolyOffset(sft.X, sft.Y, shapeInfo.angle, pt, cnt);

			// Bit 1 of mode requests the fill and bit 2 the outline, so 0xff or 255 does both.
			// Builders that draw faces fill first with mode 1 and stroke afterwards with mode 2,
			// so outlines lie on top.
			if (shapeInfo.shapeFill.style >= 0 && (mode & 1) != 0)
			{
				Color cl = shapeInfo.shapeFill.foreColor;
				int flg = 0, cnt1 = cnt;

				// Unless the line style bits 0x0f0 equal 0x10, half the line width, after
				// ConvertValue, is passed to MakePolyPoint. The division is on the uint, so 12701
				// gives 6350.
				if ((shapeInfo.shapeLine.style & 0x0f0) != 0x10)
				{
					flg = draw.ConvertValue((uint)(shapeInfo.shapeLine.width) / 2);
				}
				// MakePolyPoint may change the point count, so cnt1 is a separate copy of cnt.
				Point[] ptPolygon = draw.MakePolyPoint(pt, ref cnt1, false, flg, false);
				draw.PolygonEx(ptPolygon, cnt1, shapeInfo.shapeFill.style, cl, shapeInfo.shapeFill.backColor);
			}

			// The outline uses the offset points directly, not the MakePolyPoint result.
			if (shapeInfo.shapeLine.style >= 0 && (mode & 2) != 0)
			{
				draw.PolylineEx(pt, cnt,
					shapeInfo.shapeLine.width,
					shapeInfo.shapeLine.style,
					shapeInfo.shapeLine.foreColor,
					shapeInfo.shapeLine.backColor, null);
			}
		}

		/// <summary>
		/// 線形状の矩形を描く
		/// </summary>
		private void QuadrangleDraw(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			// Closed rectangle of five points, the last repeating the first, over the whole local
			// box.
			int cnt = 5;
			Point[] ptPolygon = new Point[cnt];
			ptPolygon[0].X = 0;
			ptPolygon[0].Y = 0;
			ptPolygon[1].X = siz.Width;
			ptPolygon[1].Y = 0;
			ptPolygon[2].X = siz.Width;
			ptPolygon[2].Y = siz.Height;
			ptPolygon[3].X = 0;
			ptPolygon[3].Y = siz.Height;
			ptPolygon[4].X = 0;
			ptPolygon[4].Y = 0;
			SegmentDraw(pos, siz, ptPolygon, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 平行四辺形を描く
		/// </summary>
		private void Parallelogram(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 5;
			// The slant offset is yellowPoint1 as a fraction of 21600 of the width. For example,
			// width 200 and 5400 give 50: the top edge runs from 50 to 200 and the bottom from 0
			// to 150.
			int wd = (int)(((siz.Width) * shapeInfo.yellowPoint1 / 21600));
			Point[] pt = new Point[cnt];
			pt[0].X = 0;
			pt[0].Y = siz.Height;
			pt[1].X = wd;
			pt[1].Y = 0;
			pt[2].X = siz.Width;
			pt[2].Y = 0;
			pt[3].X = (siz.Width - wd);
			pt[3].Y = siz.Height;
			pt[4].X = 0;
			pt[4].Y = siz.Height;
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 台形を描く
		/// </summary>
		private void Trapezoid(Point pos, Size siz, ShapeInfo shapeInfo, bool rotation)
		{
			int cnt = 5;
			int wd = (int)((siz.Width * shapeInfo.yellowPoint1 / 21600));
			Point[] pt = new Point[cnt];
			// rotation true, used by the XLSX path, puts the inset on the top edge. false, used by
			// XLS, puts it on the bottom. For example, width 200 and yellowPoint1 5400 inset each
			// end of that edge by 50.
			if (rotation)
			{
				pt[0].X = (int)(wd);
				pt[0].Y = 0;
				pt[1].X = (int)(siz.Width - wd);
				pt[1].Y = 0;

				pt[2].X = siz.Width;
				pt[2].Y = siz.Height;

				pt[3].X = 0;
				pt[3].Y = siz.Height;
				pt[4].X = (int)(wd);
				pt[4].Y = 0;
			}
			else
			{
				pt[0].X = 0;
				pt[0].Y = 0;
				pt[1].X = siz.Width;
				pt[1].Y = 0;

				pt[2].X = (int)(siz.Width - wd);
				pt[2].Y = siz.Height;

				pt[3].X = (int)(wd);
				pt[3].Y = siz.Height;
				pt[4].X = 0;
				pt[4].Y = 0;
			}
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// ひし形を描く
		/// </summary>
		private void Rhombic(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 5;
			Point[] pt = new Point[5];
			// Diamond through the midpoints of the four box edges, closed on the top point.
			pt[0].X = (int)(siz.Width / 2);
			pt[0].Y = 0;
			pt[1].X = siz.Width;
			pt[1].Y = (int)(siz.Height / 2);
			pt[2].X = (int)(siz.Width / 2);
			pt[2].Y = siz.Height;
			pt[3].X = 0;
			pt[3].Y = (int)(siz.Height / 2);
			pt[4].X = (int)(siz.Width / 2);
			pt[4].Y = 0;
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 角丸矩形を描く
		/// </summary>
		private void CornerQuadrangle(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0;
			Rectangle rc = new Rectangle(0, 0, siz.Width, siz.Height);
			// The corner radius is half the shorter side scaled by yellowPoint1 / 10800. For a
			// 100x60 box and 3600, the radius is 30 * 3600 / 10800 = 10.
			int i = ((rc.Width < rc.Height) ? rc.Width : rc.Height) / 2;
			Point[] pt = draw.MakeRoundRect(rc, i * shapeInfo.yellowPoint1 / 10800, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 八角形を描く
		/// </summary>
		private void Octagon(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 9;
			// The corner cut is half the shorter side scaled by yellowPoint1 / 10800. For a 120x80
			// box and 5400, it is 40 * 5400 / 10800 = 20. A cut of 0 produces duplicate corners,
			// which PointCheck merges.
			int wd = ((siz.Width < siz.Height) ? siz.Width : siz.Height) / 2;
			wd = wd * shapeInfo.yellowPoint1 / 10800;
			Point[] pt = new Point[cnt];
			pt[0].X = 0;
			pt[0].Y = wd;
			pt[1].X = wd;
			pt[1].Y = 0;
			pt[2].X = siz.Width - wd;
			pt[2].Y = 0;
			pt[3].X = siz.Width;
			pt[3].Y = wd;
			pt[4].X = siz.Width;
			pt[4].Y = siz.Height - wd;
			pt[5].X = siz.Width - wd;
			pt[5].Y = siz.Height;
			pt[6].X = wd;
			pt[6].Y = siz.Height;
			pt[7].X = 0;
			pt[7].Y = siz.Height - wd;
			pt[8].X = 0;
			pt[8].Y = wd;
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 二等辺三角形を描く
		/// </summary>
		private void IsoscelesTriangle(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 4;
			Point[] pt = new Point[cnt];
			pt[0].X = 0;
			pt[0].Y = siz.Height;
			// The apex x is yellowPoint1 as a fraction of 21600 of the width. For example, 10800
			// centres the apex, and 0 puts it above the left corner.
			pt[1].X = (int)(((siz.Width * shapeInfo.yellowPoint1) / 21600));
			pt[1].Y = 0;
			pt[2].X = siz.Width;
			pt[2].Y = siz.Height;
			pt[3].X = 0;
			pt[3].Y = siz.Height;
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 直角三角形を描く
		/// </summary>
		private void RightTriangle(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 4;
			Point[] pt = new Point[cnt];
			// The right angle sits at the bottom-left corner. The hypotenuse runs from the
			// top-left corner to the bottom-right corner.
			pt[0].X = 0;
			pt[0].Y = 0;
			pt[1].X = siz.Width;
			pt[1].Y = siz.Height;
			pt[2].X = 0;
			pt[2].Y = siz.Height;
			pt[3].X = 0;
			pt[3].Y = 0;
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 楕円を描く
		/// </summary>
		private void Ellipse(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0;
			Rectangle rc = new Rectangle(0, 0, siz.Width, siz.Height);
			Point[] pt = new Point[80];
			// The full 0..360 arc fills pt and sets cnt. The array is sized at 80.
			draw.MakeCircleArc(pt, rc, ref cnt, 0, 360);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 六角形を描く
		/// </summary>
		private void Hexagon(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 7;
			// The inset of the slanted sides is yellowPoint1 as a fraction of 21600 of the width.
			// The side points sit at half height.
			int wd = (int)((siz.Width * shapeInfo.yellowPoint1) / 21600);
			Point[] pt = new Point[cnt];
			pt[0].X = 0;
			pt[0].Y = (int)(siz.Height / 2);
			pt[1].X = wd;
			pt[1].Y = 0;
			pt[2].X = siz.Width - wd;
			pt[2].Y = 0;
			pt[3].X = siz.Width;
			pt[3].Y = (int)(siz.Height / 2);
			pt[4].X = (int)(siz.Width - wd);
			pt[4].Y = siz.Height;
			pt[5].X = wd;
			pt[5].Y = siz.Height;
			pt[6].X = 0;
			pt[6].Y = (int)(siz.Height / 2);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 十字を描く
		/// </summary>
		private void CrissCross(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 13;
			// The arm inset is half the shorter side scaled by yellowPoint1 / 10800. The 13 points
			// trace the cross clockwise from the upper left arm and close on the first point.
			int wd = ((siz.Width < siz.Height) ? siz.Width : siz.Height) / 2;
			wd = wd * shapeInfo.yellowPoint1 / 10800;
			Point[] pt = new Point[cnt];
			pt[0].X = 0;
			pt[0].Y = wd;
			pt[1].X = wd;
			pt[1].Y = wd;
			pt[2].X = wd;
			pt[2].Y = 0;
			pt[3].X = siz.Width - wd;
			pt[3].Y = 0;
			pt[4].X = siz.Width - wd;
			pt[4].Y = wd;
			pt[5].X = siz.Width;
			pt[5].Y = wd;
			pt[6].X = siz.Width;
			pt[6].Y = siz.Height - wd;
			pt[7].X = siz.Width - wd;
			pt[7].Y = siz.Height - wd;
			pt[8].X = siz.Width - wd;
			pt[8].Y = siz.Height;
			pt[9].X = wd;
			pt[9].Y = siz.Height;
			pt[10].X = wd;
			pt[10].Y = siz.Height - wd;
			pt[11].X = 0;
			pt[11].Y = siz.Height - wd;
			pt[12].X = 0;
			pt[12].Y = wd;
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// 五角形を描く
		/// </summary>
		private void Pentagonal(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 6;
			Point[] pt = new Point[cnt];
			pt[0].X = (int)(siz.Width / 2);
			pt[0].Y = 0;
			pt[1].X = (int)(siz.Width);
			// The shoulder height and base inset are fixed ratios of the box, 69/182 and 9/46. For
			// a 460x182 box, the shoulders are at y 69 and the base corners at x 90 and 370.
			pt[1].Y = (int)(siz.Height * 69 / 182);
			pt[2].X = (int)(siz.Width - (siz.Width * 9 / 46));
			pt[2].Y = (int)(siz.Height);
			pt[3].X = (int)(siz.Width * 9 / 46);
			pt[3].Y = (int)(siz.Height);
			pt[4].X = 0;
			pt[4].Y = (int)(siz.Height * 69 / 182);
			pt[5].X = (int)(siz.Width / 2);
			pt[5].Y = 0;
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 0xff, 100);
		}

		/// <summary>
		/// シリンダを描く
		/// </summary>
		private void Cylinder(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0;
			// The cap ellipse spans the full width with a height of yellowPoint1 as a fraction of
			// 21600 of the box height. In this code the Rectangle's Width and Height act as the
			// far corner, which is the same thing at origin (0,0).
			Rectangle rc = new Rectangle(0, 0, siz.Width, siz.Height * shapeInfo.yellowPoint1 / 21600);
			int count = 0;
			Point[] pt = new Point[80];

			// The body outline starts at the right side at mid-cap height, follows the 0..180 arc
			// shifted to the bottom of the box, and ends at the left side at mid-cap height.
			pt[count].X = siz.Width; pt[count].Y = rc.Height / 2; count++;

			Point[] ptOther = new Point[80];
			draw.MakeCircleArc(ptOther, rc, ref cnt, 0, 180);
			for (int i = 0; i < cnt; i++)
			{
				pt[count].X = ptOther[i].X;
				pt[count].Y = ptOther[i].Y + (siz.Height - rc.Height);
				count++;
			}

			pt[count].X = 0; pt[count].Y = rc.Height / 2; count++;
			PointCheck(pt, ref count);
			// The order matters. The body is filled first, then the full top ellipse is filled
			// over it, and only then are both outlines stroked, so no fill covers a line.
			SegmentDraw(pos, siz, pt, count, shapeInfo, 1, 100);

			// ptOther is refilled with the whole ellipse at the top of the box; the earlier half
			// arc in it is no longer needed.
			draw.MakeCircleArc(ptOther, rc, ref cnt, 0, 360);
			PointCheck(ptOther, ref cnt);
			SegmentDraw(pos, siz, ptOther, cnt, shapeInfo, 1, 120);

			// The body outline is open, so its top edge comes from the ellipse outline stroked
			// next.
			SegmentDraw(pos, siz, pt, count, shapeInfo, 2, 100);
			SegmentDraw(pos, siz, ptOther, cnt, shapeInfo, 2, 100);
		}

		/// <summary>
		/// プリズム（角柱）を描く
		/// </summary>
		private void Rectangular(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int	cnt = 5;
			// The depth of the top and side faces is the shorter side scaled by yellowPoint1 /
			// 21600.
			int wd = ((siz.Width < siz.Height) ? siz.Width : siz.Height) * shapeInfo.yellowPoint1 / 21600;

			Point[] pt = new Point[5];
			pt[0] = new Point(0,				wd);
			pt[1] = new Point(siz.Width - wd,	wd);
			pt[2] = new Point(siz.Width - wd,	siz.Height);
			pt[3] = new Point(0,				siz.Height);
			pt[4] = new Point(0,				wd);
			PointCheck(pt, ref cnt);
			// Three faces are filled in turn: front, top and side. They are followed by separate
			// outline passes. PointCheck may shorten the fill lists, while the outline calls below
			// pass fixed counts of 5, 4 and 3.
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 100);

			cnt = 5;
			pt[0] = new Point(wd,			0);
			pt[1] = new Point(siz.Width,	0);
			pt[2] = new Point(siz.Width - wd,	wd);
			pt[3] = new Point(0,				wd);
			pt[4] = new Point(wd,			0);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 120);

			cnt = 5;
			pt[0] = new Point(siz.Width,	0);
			pt[1] = new Point(siz.Width - wd,		wd);
			pt[2] = new Point(siz.Width - wd,		siz.Height);
			pt[3] = new Point(siz.Width,	siz.Height - wd);
			pt[4] = new Point(siz.Width,	0);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 80);

			// Closed outline of the front face.
			pt[0] = new Point(0, wd);
			pt[1] = new Point(siz.Width - wd, wd);
			pt[2] = new Point(siz.Width - wd, siz.Height);
			pt[3] = new Point(0, siz.Height);
			pt[4] = new Point(0, wd);
			SegmentDraw(pos, siz, pt, 5, shapeInfo, 2, 100);

			pt[0] = new Point(0, wd);
			pt[1] = new Point(wd, 0);
			pt[2] = new Point(siz.Width, 0);
			pt[3] = new Point(siz.Width - wd, wd);
			// The top face is stroked as an open four-point path, so the edge it shares with the
			// front is not drawn twice. The next call adds only the two outer side edges.
			SegmentDraw(pos, siz, pt, 4, shapeInfo, 2, 100);

			pt[0] = new Point(siz.Width, 0);
			pt[1] = new Point(siz.Width, siz.Height - wd);
			pt[2] = new Point(siz.Width - wd, siz.Height);
			SegmentDraw(pos, siz, pt, 3, shapeInfo, 2, 100);
		}

		/// <summary>
		/// 額縁を描く
		/// </summary>
		private void PictureFrame(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int	cnt = 5;
			// The bevel width is the shorter side scaled by yellowPoint1 / 21600. The inner face
			// and four bevel strips are filled first, each strip with a different last argument,
			// before any outline.
			int wd = ((siz.Width < siz.Height) ? siz.Width : siz.Height) * shapeInfo.yellowPoint1 / 21600;

			Point[] pt = new Point[5];
			pt[0] = new Point(wd, wd);
			pt[1] = new Point(siz.Width - wd, wd);
			pt[2] = new Point(siz.Width - wd, siz.Height - wd);
			pt[3] = new Point(wd, siz.Height - wd);
			pt[4] = new Point(wd, wd);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 100);

			cnt = 5;
			pt[0] = new Point(wd, wd);
			pt[1] = new Point(0, 0);
			pt[2] = new Point(siz.Width, 0);
			pt[3] = new Point(siz.Width - wd, wd);
			pt[4] = new Point(wd, wd);
			PointCheck(pt, ref cnt);
			// The bevel strips are closed trapezoids between the outer edge and the inner
			// rectangle: top, left, bottom, then right.
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 120);

			cnt = 5;
			pt[0] = new Point(0, 0);
			pt[1] = new Point(wd, wd);
			pt[2] = new Point(wd, siz.Height - wd);
			pt[3] = new Point(0, siz.Height);
			pt[4] = new Point(0, 0);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 140);

			cnt = 5;
			pt[0] = new Point(0, siz.Height);
			pt[1] = new Point(wd, siz.Height - wd);
			pt[2] = new Point(siz.Width - wd, siz.Height - wd);
			pt[3] = new Point(siz.Width, siz.Height);
			pt[4] = new Point(0, siz.Height);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 80);

			cnt = 5;
			pt[0] = new Point(siz.Width, 0);
			pt[1] = new Point(siz.Width, siz.Height);
			pt[2] = new Point(siz.Width - wd, siz.Height - wd);
			pt[3] = new Point(siz.Width - wd, wd);
			pt[4] = new Point(siz.Width, 0);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 60);

			cnt = 5;
			pt[0] = new Point(0, 0);
			pt[1] = new Point(siz.Width, 0);
			pt[2] = new Point(siz.Width, siz.Height);
			pt[3] = new Point(0, siz.Height);
			pt[4] = new Point(0, 0);
			PointCheck(pt, ref cnt);
			// Outlines are the outer rectangle and the inner rectangle, followed by four short
			// diagonals that join matching corners.
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 2, 100);

			cnt = 5;
			pt[0] = new Point(wd, wd);
			pt[1] = new Point(siz.Width - wd, wd);
			pt[2] = new Point(siz.Width - wd, siz.Height - wd);
			pt[3] = new Point(wd, siz.Height - wd);
			pt[4] = new Point(wd, wd);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 2, 100);

			pt[0] = new Point(0, 0);
			pt[1] = new Point(wd, wd);
			SegmentDraw(pos, siz, pt, 2, shapeInfo, 2, 100);

			pt[0] = new Point(0, siz.Height);
			pt[1] = new Point(wd, siz.Height - wd);
			SegmentDraw(pos, siz, pt, 2, shapeInfo, 2, 100);

			pt[0] = new Point(siz.Width, siz.Height);
			pt[1] = new Point(siz.Width - wd, siz.Height - wd);
			SegmentDraw(pos, siz, pt, 2, shapeInfo, 2, 100);

			pt[0] = new Point(siz.Width, 0);
			pt[1] = new Point(siz.Width - wd, wd);
			SegmentDraw(pos, siz, pt, 2, shapeInfo, 2, 100);
		}

		/// <summary>
		/// メモを描く
		/// </summary>
		private void Memo(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 6;
			// The fold size is yellowPoint1 as a fraction of 21600 of each side. The body polygon
			// cuts the corner between (Width, h3) and (w3, Height).
			int w3 = siz.Width * shapeInfo.yellowPoint1 / 21600;
			int h3 = siz.Height * shapeInfo.yellowPoint1 / 21600;

			Point[] pt = new Point[80];
			pt[0] = new Point(0, 0);
			pt[1] = new Point(siz.Width, 0);
			pt[2] = new Point(siz.Width, h3);
			pt[3] = new Point(w3, siz.Height);
			pt[4] = new Point(0, siz.Height);
			pt[5] = new Point(0, 0);
			PointCheck(pt, ref cnt);
			// The body is filled first. The fold and the body outline are drawn after it, so they
			// sit above the fill.
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 100);

			cnt = 0;
			// After these lines, orgx and orgy equal the original w3 and h3, and w3 and h3 hold
			// the remaining extent from there to the box edges.
			w3 = siz.Width - w3;
			h3 = siz.Height - h3;
			int orgx = siz.Width - w3;
			int orgy = siz.Height - h3;

			pt[cnt] = new Point(siz.Width, orgy); cnt++;
			// The fold curve runs from (Width, orgy) to (orgx, Height) through fixed fractions of
			// the remaining extent in 756ths. For a 756x756 box and 16200, orgx is 567 and the
			// remainder is 189, so the second point has x = 567 + 189 * 704 / 756 = 743.
			pt[cnt] = new Point(orgx + w3 * 704 / 756, orgy + h3 * 26 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 646 / 756, orgy + h3 * 51 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 599 / 756, orgy + h3 * 68 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 565 / 756, orgy + h3 * 79 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 544 / 756, orgy + h3 * 85 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 518 / 756, orgy + h3 * 92 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 491 / 756, orgy + h3 * 98 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 482 / 756, orgy + h3 * 100 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 453 / 756, orgy + h3 * 105 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 440 / 756, orgy + h3 * 107 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 418 / 756, orgy + h3 * 109 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 405 / 756, orgy + h3 * 111 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 359 / 756, orgy + h3 * 110 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 338 / 756, orgy + h3 * 108 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 320 / 756, orgy + h3 * 105 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 302 / 756, orgy + h3 * 101 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 284 / 756, orgy + h3 * 95 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 266 / 756, orgy + h3 * 87 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 235 / 756, orgy + h3 * 68 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 211 / 756, orgy + h3 * 45 / 756); cnt++;
			pt[cnt] = new Point(orgx + w3 * 197 / 756, orgy + h3 * 27 / 756); cnt++;
			pt[cnt] = new Point(orgx, siz.Height); cnt++;
			pt[cnt] = new Point(siz.Width, orgy); cnt++;
			PointCheck(pt, ref cnt);
			// The fold is filled as a closed shape, then stroked with cnt - 1 points, which leaves
			// out the closing straight edge.
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 1, 80);
			// Only the curved edge of the fold is stroked, because the final point, which repeats
			// the start, is dropped from the count.
			SegmentDraw(pos, siz, pt, (cnt - 1), shapeInfo, 2, 100);

			// The fold sizes are recomputed because w3 and h3 were overwritten. The body outline
			// is stroked last, on top of the fold fill.
			cnt = 6;
			w3 = siz.Width * shapeInfo.yellowPoint1 / 21600;
			h3 = siz.Height * shapeInfo.yellowPoint1 / 21600;

			pt[0] = new Point(0, 0);
			pt[1] = new Point(siz.Width, 0);
			pt[2] = new Point(siz.Width, h3);
			pt[3] = new Point(w3, siz.Height);
			pt[4] = new Point(0, siz.Height);
			pt[5] = new Point(0, 0);
			PointCheck(pt, ref cnt);
			SegmentDraw(pos, siz, pt, cnt, shapeInfo, 2, 100);
		}

		/// <summary>
		/// 両中カッコを描く
		/// </summary>
		private void Brackets(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0, cnt1 = 0, cnt2 = 0, cnt3 = 0, i;
			// The corner radius is the shorter side scaled by yellowPoint1 / 21600. The arc box is
			// 2 * radius square.
			int work = ((siz.Width < siz.Height) ? siz.Width : siz.Height) * shapeInfo.yellowPoint1 / 21600;
			Rectangle rc = new Rectangle(0, 0, work * 2, work * 2);
			Point[] ptPolygon1 = new Point[80];
			Point[] ptPolygon2 = new Point[80];
			Point[] ptPolygon3 = new Point[80];
			Point[] pt = new Point[80];

			// The bottom-left and top-left arcs go into both the fill list and the left bracket.
			// The top-right and bottom-right arcs go into the fill list and the right bracket.
			draw.MakeCircleArc(pt, rc, ref cnt, 90, 180);

			for (i = 0; i < cnt; i++, cnt1++, cnt2++)
			{
				ptPolygon1[cnt1].X = ptPolygon2[cnt2].X = pt[i].X;
				ptPolygon1[cnt1].Y = ptPolygon2[cnt2].Y = pt[i].Y + (siz.Height - (work * 2));
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 180, 270);
			for (i = 0; i < cnt; i++, cnt1++, cnt2++)
			{
				ptPolygon1[cnt1].X = ptPolygon2[cnt2].X = pt[i].X;
				ptPolygon1[cnt1].Y = ptPolygon2[cnt2].Y = pt[i].Y;
			}

			// The right-hand arcs are shifted by Width - 2 * radius so they touch the right edge.
			draw.MakeCircleArc(pt, rc, ref cnt, 270, 360);
			for (i = 0; i < cnt; i++, cnt1++, cnt3++)
			{
				ptPolygon1[cnt1].X = ptPolygon3[cnt3].X = pt[i].X + (siz.Width - (work * 2));
				ptPolygon1[cnt1].Y = ptPolygon3[cnt3].Y = pt[i].Y;
			}
	
			draw.MakeCircleArc(pt, rc, ref cnt, 0, 90);

			for (i = 0; i < cnt; i++, cnt1++, cnt3++)
			{
				ptPolygon1[cnt1].X = ptPolygon3[cnt3].X = pt[i].X + (siz.Width - (work * 2));
				ptPolygon1[cnt1].Y = ptPolygon3[cnt3].Y = pt[i].Y + (siz.Height - (work * 2));
			}

			PointCheck(ptPolygon1, ref cnt1);
			// The four arcs are filled as one rounded area. The two brackets are then stroked as
			// separate open paths, so no top or bottom edge is drawn.
			SegmentDraw(pos, siz, ptPolygon1, cnt1, shapeInfo, 1, 100);

			PointCheck(ptPolygon2, ref cnt2);
			SegmentDraw(pos, siz, ptPolygon2, cnt2, shapeInfo, 2, 100);

			PointCheck(ptPolygon3, ref cnt3);
			SegmentDraw(pos, siz, ptPolygon3, cnt3, shapeInfo, 2, 100);
		}

		/// <summary>
		/// 両中カッコを描く
		/// </summary>
		private void CurlyBrace(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0, cnt1 = 0, cnt2 = 0, cnt3 = 0, i;
			// The curl radius is the shorter side scaled by yellowPoint1 / 21600. Each brace is
			// built from four quarter arcs around a middle point at half height.
			int work = ((siz.Width < siz.Height) ? siz.Width : siz.Height) * shapeInfo.yellowPoint1 / 21600;
			Rectangle rc = new Rectangle(0, 0, work * 2, work * 2);
			Point[] ptPolygon1 = new Point[400];
			Point[] ptPolygon2 = new Point[200];
			Point[] ptPolygon3 = new Point[200];
			Point[] pt = new Point[80];

			draw.MakeCircleArc(pt, rc, ref cnt, 90, 180);
			for (i = 0; i < cnt; i++, cnt1++, cnt2++)
			{
				ptPolygon1[cnt1].X = ptPolygon2[cnt2].X = pt[i].X + (work * 2);
				ptPolygon1[cnt1].Y = ptPolygon2[cnt2].Y = pt[i].Y + (siz.Height - (work * 2));
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 270, 360);
			// Some arcs are walked backwards so each brace's points run continuously from its top
			// to its bottom. Arc lists built forward would zigzag.
			for (i = cnt - 1; i >= 0; i--, cnt1++, cnt2++)
			{
				ptPolygon1[cnt1].X = ptPolygon2[cnt2].X = pt[i].X;
				ptPolygon1[cnt1].Y = ptPolygon2[cnt2].Y = pt[i].Y + (siz.Height / 2);
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 0, 90);
			for (i = cnt - 1; i >= 0; i--, cnt1++, cnt2++)
			{
				ptPolygon1[cnt1].X = ptPolygon2[cnt2].X = pt[i].X;
				ptPolygon1[cnt1].Y = ptPolygon2[cnt2].Y = pt[i].Y + (siz.Height / 2) - (work * 2);
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 180, 270);
			for (i = 0; i < cnt; i++, cnt1++, cnt2++)
			{
				ptPolygon1[cnt1].X = ptPolygon2[cnt2].X = pt[i].X + (work * 2);
				ptPolygon1[cnt1].Y = ptPolygon2[cnt2].Y = pt[i].Y;
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 270, 360);
			// The right brace mirrors the left: arcs are shifted to the right edge, and its middle
			// point lies on x = Width.
			for (i = 0; i < cnt; i++, cnt1++, cnt3++)
			{
				ptPolygon1[cnt1].X = ptPolygon3[cnt3].X = pt[i].X + (siz.Width - (work * 2));
				ptPolygon1[cnt1].Y = ptPolygon3[cnt3].Y = pt[i].Y;
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 90, 180);
			for (i = cnt - 1; i >= 0; i--, cnt1++, cnt3++)
			{
				ptPolygon1[cnt1].X = ptPolygon3[cnt3].X = pt[i].X + siz.Width;
				ptPolygon1[cnt1].Y = ptPolygon3[cnt3].Y = pt[i].Y + (siz.Height / 2) - (work * 2);
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 180, 270);
			for (i = cnt - 1; i >= 0; i--, cnt1++, cnt3++)
			{
				ptPolygon1[cnt1].X = ptPolygon3[cnt3].X = pt[i].X + siz.Width;
				ptPolygon1[cnt1].Y = ptPolygon3[cnt3].Y = pt[i].Y + (siz.Height / 2);
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 0, 90);
			for (i = 0; i < cnt; i++, cnt1++, cnt3++)
			{
				ptPolygon1[cnt1].X = ptPolygon3[cnt3].X = pt[i].X + (siz.Width - (work * 2));
				ptPolygon1[cnt1].Y = ptPolygon3[cnt3].Y = pt[i].Y + (siz.Height - (work * 2));
			}
	
			// The fill list is closed by repeating its first point. The braces themselves are
			// stroked as two open paths.
			ptPolygon1[cnt1] = ptPolygon1[0];
			cnt1++;
			PointCheck(ptPolygon1, ref cnt1);
			SegmentDraw(pos, siz, ptPolygon1, cnt1, shapeInfo, 1, 100);

			PointCheck(ptPolygon2, ref cnt2);
			SegmentDraw(pos, siz, ptPolygon2 , cnt2, shapeInfo, 2, 100);

			PointCheck(ptPolygon3, ref cnt3);
			SegmentDraw(pos, siz, ptPolygon3 , cnt3, shapeInfo, 2, 100);
		}

		/// <summary>
		/// 左表示のかぎ型
		/// </summary>
		private void Broach(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0, cnt1 = 0, i;
			// The corner radius is the shorter side scaled by yellowPoint1 / 21600. The arc box is
			// shifted by -radius so each quarter arc is centred on a box corner, which makes the
			// corners concave.
			int work = ((siz.Width < siz.Height) ? siz.Width : siz.Height) * shapeInfo.yellowPoint1 / 21600;
			Rectangle rc = new Rectangle(0, 0, work * 2, work * 2);
			Point[] ptPolygon1 = new Point[80];
			Point[] pt = new Point[80];

			draw.MakeCircleArc(pt, rc, ref cnt, 0, 90);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				// Centred on the top-left corner, this is the first of four corner arcs taken in
				// the order top-left, bottom-left, bottom-right and top-right.
				ptPolygon1[cnt1].X = pt[i].X - work;
				ptPolygon1[cnt1].Y = pt[i].Y - work;
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 270, 360);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X - work;
				ptPolygon1[cnt1].Y = pt[i].Y + (siz.Height - work);
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 180, 270);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X + (siz.Width - work);
				ptPolygon1[cnt1].Y = pt[i].Y + (siz.Height - work);
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 90, 180);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X + (siz.Width - work);
				ptPolygon1[cnt1].Y = pt[i].Y - work;
			}
	
			ptPolygon1[cnt1] = ptPolygon1[0];
			cnt1++;
			PointCheck(ptPolygon1, ref cnt1);

			// The closed outline is copied in reverse order before being filled and stroked. The
			// buffer is 80 points, the same size as ptPolygon1.
			Point[] ptPolygon2 = new Point[80];
			for (i = 0; i < cnt1; i++)
			{
				ptPolygon2[i] = ptPolygon1[cnt1 - i - 1];
			}
			SegmentDraw(pos, siz, ptPolygon2, cnt1, shapeInfo, 255, 100);
		}

		/// <summary>
		/// 左中カッコを描く
		/// </summary>
		private void LeftBrackets(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0, cnt1 = 0, i;
			// The vertical radius of the curls is yellowPoint1 as a fraction of 21600 of the
			// height. The horizontal radius is the full width, because the arc box is twice the
			// width.
			int work = (siz.Height * shapeInfo.yellowPoint1 / 21600);
			// With the arc centres at x = Width, the bracket bulges to x = 0 between its top and
			// bottom ends. The shape is open and is both filled and stroked with mode 255.
			Rectangle rc = new Rectangle(0, 0, siz.Width * 2, work * 2);
			Point[] ptPolygon1 = new Point[80];
			Point[] pt = new Point[80];

			draw.MakeCircleArc(pt, rc, ref cnt, 90, 180);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X;
				ptPolygon1[cnt1].Y = pt[i].Y + (siz.Height - work * 2);
			}
	
			draw.MakeCircleArc(pt, rc, ref cnt, 180, 270);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X;
				ptPolygon1[cnt1].Y = pt[i].Y;
			}

			PointCheck(ptPolygon1, ref cnt1);
			SegmentDraw(pos, siz, ptPolygon1, cnt1, shapeInfo, 255, 100);
		}

		/// <summary>
		/// 右中カッコを描く
		/// </summary>
		private void RightBrackets(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0, cnt1 = 0, i;
			// Mirror of the left bracket: the same arc box is used and shifted by -Width, so the
			// centres sit at x = 0 and the curve reaches x = Width.
			int work = (siz.Height * shapeInfo.yellowPoint1 / 21600);
			Rectangle rc = new Rectangle(0, 0, siz.Width * 2, work * 2);
			Point[] ptPolygon1 = new Point[80];
			Point[] pt = new Point[80];

			draw.MakeCircleArc(pt, rc, ref cnt, 270, 360);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				// The top-right arc comes first, then the bottom-right arc lowered to the bottom
				// of the box.
				ptPolygon1[cnt1].X = pt[i].X - siz.Width;
				ptPolygon1[cnt1].Y = pt[i].Y;
			}
	
			draw.MakeCircleArc(pt, rc, ref cnt, 0, 90);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X - siz.Width;
				ptPolygon1[cnt1].Y = pt[i].Y + (siz.Height - work * 2);
			}

			PointCheck(ptPolygon1, ref cnt1);
			SegmentDraw(pos, siz, ptPolygon1, cnt1, shapeInfo, 255, 100);
		}
		/// <summary>
		/// 左中括弧を描く
		/// </summary>
		private void LeftCurlyBrace(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0, cnt1 = 0, i;
			// The curl height is yellowPoint1 as a fraction of 21600 of the height, and the arcs
			// span the full width.
			int work = siz.Height * shapeInfo.yellowPoint1 / 21600;
			Rectangle rc = new Rectangle(0, 0, siz.Width, work * 2);
			Point[] ptPolygon1 = new Point[80];
			Point[]	pt	= new Point[80];
			// yellowPoint2 as a fraction of 21600 of the height places the brace's middle point,
			// where the two inner arcs meet.
			int height1 = siz.Height * shapeInfo.yellowPoint2 / 21600;

			draw.MakeCircleArc(pt, rc, ref cnt, 90, 180);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X + (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y + (siz.Height - work * 2);
			}
			draw.MakeCircleArc(pt, rc, ref cnt, 270, 360);
			for (i = cnt - 1; i >= 0; i--, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X - (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y + height1;
			}
			draw.MakeCircleArc(pt, rc, ref cnt, 0, 90);
			for (i = cnt - 1; i >= 0; i--, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X - (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y + height1 - (work * 2);
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 180, 270);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X + (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y;
			}

			PointCheck(ptPolygon1, ref cnt1);
			SegmentDraw(pos, siz, ptPolygon1, cnt1, shapeInfo, 255, 100);
		}

		/// <summary>
		/// 右中括弧を描く
		/// </summary>
		private void RightCurlyBrace(Point pos, Size siz, ShapeInfo shapeInfo)
		{
			int cnt = 0, cnt1 = 0, i;
			int work = siz.Height * shapeInfo.yellowPoint1 / 21600;
			Rectangle rc = new Rectangle(0, 0, siz.Width, work * 2);
			Point[] ptPolygon1 = new Point[80];
			Point[]	pt	= new Point[80];
			int height1 = siz.Height * shapeInfo.yellowPoint2 / 21600;

			draw.MakeCircleArc(pt, rc, ref cnt, 270, 360);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X - (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y;
			}
			draw.MakeCircleArc(pt, rc, ref cnt, 90, 180);
			for (i = cnt - 1; i >= 0; i--, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X + (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y + height1 - (work * 2);
			}
			draw.MakeCircleArc(pt, rc, ref cnt, 180, 270);
			for (i = cnt - 1; i >= 0; i--, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X + (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y + height1;
			}

			draw.MakeCircleArc(pt, rc, ref cnt, 0, 90);
			for (i = 0; i < cnt; i++, cnt1++)
			{
				ptPolygon1[cnt1].X = pt[i].X - (siz.Width / 2);
				ptPolygon1[cnt1].Y = pt[i].Y + (siz.Height - work * 2);
			}

			PointCheck(ptPolygon1, ref cnt1);
			SegmentDraw(pos, siz, ptPolygon1, cnt1, shapeInfo, 255, 100);
		}

		private static int[] lineNormal = new int[]{0, 152400, 635000, 254000, 0 };
	}
}

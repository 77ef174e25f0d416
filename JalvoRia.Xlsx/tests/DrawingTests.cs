/*
 * Checks drawings on XlsxCore: pictures, metafiles, lines, shapes and text boxes placed on cells.
 * They are read back through GetShapeCount, GetShapeType and GetShapeData, deleted by name and
 * saved. Shape turns one shape into a compact string of kind flags, line width, end arrow, anchor
 * and flips, and Shapes joins all shapes in order. Anchors are checked on Grid, where each column
 * is 80 and each row 20 in the units of the offsets. A final test checks the relationship ids and
 * part names chosen next to existing ones.
 */
using System;
using System.IO;
using System.Linq;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class DrawingTests
	{
		// 列幅 10（80 ピクセル）、行の高さ 15pt（20 ピクセル）
		const string Grid = "<sheetViews><sheetView workbookViewId=\"0\"/></sheetViews><sheetFormatPr defaultRowHeight=\"15\"/><cols><col min=\"1\" max=\"10\" width=\"10\" customWidth=\"1\"/></cols><sheetData/>";

		/// <summary>
		/// lineWeight 19050 comes back as the width of lines, shapes and text boxes, while pictures
		/// report 9525. fontPoint 1400 reads back as 14.
		/// </summary>
		static readonly DrawValue Value = new DrawValue { lineColor = 0x0000FF, lineWeight = 19050, lineStyle = 1, arrowTypeE = 2, fillColor = 0x00FF00, fontName = "Arial", fontPoint = 1400, fontColor = 0xFF0000, fontStyle = 1, textAlign = 1, textAnchor = 1 };

		// 種類/図形/画像/メタファイル/テキストボックス 線幅 終点の矢印 位置 反転
		static string Shape(XlsxCore x, int pos)
		{
			SHAPEDATA d = new SHAPEDATA();
			SHAPEPOSITION p = new SHAPEPOSITION();
			x.GetShapeData(pos, ref d, ref p);
			return d.drawType + "/" + d.shapeType + "/" + d.isImage + "/" + d.bMetafile + "/" + d.isTextBox + " " + d.lineWidth + " " + d.arrowStyleE
				+ " " + p.sx + "+" + p.sxh + "," + p.sy + "+" + p.syv + "-" + p.ex + "+" + p.exh + "," + p.ey + "+" + p.eyv + (d.flipH ? " H" : "") + (d.flipV ? " V" : "");
		}

		static string Shapes(XlsxCore x)
		{
			int count = 0, pos = 0, type = -1;
			// The shape read is the one at pos - 1, so GetShapeType is expected to leave pos one
			// past the shape it reports.
			x.GetShapeCount(ref count, ref pos);
			string[] all = new string[count];
			for (int i = 0; i < count; i++)
			{
				x.GetShapeType(ref type, ref pos);
				all[i] = Shape(x, pos - 1);
			}
			return string.Join("|", all);
		}

		[Fact]
		public void Drawings_AddedReadBackAndSaved()
		{
			using (ScratchBook b = new ScratchBook(ScratchBook.Make(new[] { Grid })))
			{
				XlsxCore x = b.X;
				// From B2 with -1 offsets, 96 x 48: 96 covers column B's 80 plus 16 into C (2+16).
				// 48 covers rows 2 and 3 plus 8 into row 4 (3+8).
				x.Cell("B2").AddImage(ScratchBook.Data("picture.png"), -1, -1, -1, -1, 96, 48, Value, 0, 0, "Pic1");
				// From E2 plus 5, the width 5 + 100 = 105 ends 25 into column F (5+25). The height
				// of 105 is five rows plus 5 more (6+5).
				x.Cell("E2").AddImage(ScratchBook.Data("block.emf"), 5, 5, -1, -1, 100, 100, Value, 0, 0, "Meta");
				x.Cell("B8:D10").AddLine(1, -1, -1, -1, -1, -1, -1, Value, 0);
				x.Cell("F8").AddShape(5, 3, 4, -1, -1, 80, 40, Value, 1);
				// An end on a cell edge is given as the earlier cell plus its full size. So 40
				// down from B14 is 14+20, not 15+0, and the line's end is likewise 3+80.
				x.Cell("B14").AddTextBox(5, "Hello box", -1, -1, -1, -1, 150, 40, Value, 0);
				Assert.Equal(0, (int)x.ErrorNo);
				Assert.Equal(new[] { "Pic1", "Meta" }, x.ImageNames());
				string picture = "1/0/True/False/False 9525 0 1+0,1+0-2+16,3+8", line = "2/1/False/False/False 19050 2 1+0,7+0-3+80,9+20";
				string shape = "2/5/False/False/False 19050 0 5+3,8+4-6+3,10+4", textBox = "2/5/False/False/True 19050 0 1+0,13+0-2+70,14+20";
				Assert.Equal(picture + "|1/0/True/True/False 9525 0 4+5,1+5-5+25,6+5|" + line + "|" + shape + "|" + textBox, Shapes(x));
				SHAPEDATA data = new SHAPEDATA();
				SHAPEPOSITION position = new SHAPEPOSITION();
				x.GetShapeData(1, ref data, ref position);
				// The metafile's bytes come back unchanged.
				Assert.Equal(File.ReadAllBytes(ScratchBook.Data("block.emf")), data.image);

				TEXTBOXINFO info = new TEXTBOXINFO();
				// Only the text box, at index 4, has text box info; the picture at index 0 returns
				// false.
				Assert.False(x.GetTextBoxInfo(0, ref info));
				Assert.True(x.GetTextBoxInfo(4, ref info));
				Assert.Equal("1 1", info.row + " " + info.col[0]);
				TEXTBOXDATA text = new TEXTBOXDATA();
				x.GetTextBoxData(4, 0, 0, ref text);
				Assert.Equal("Hello box Arial 14 1", text.text + " " + text.fontName + " " + text.fontPoint + " " + text.fontStyle);

				x.DeleteImage("Meta");
				Assert.Equal(0, (int)x.ErrorNo);
				// A second delete of the same name fails with ImageNameNotFound.
				x.DeleteImage("Meta");
				Assert.Equal(ErrorNo.ImageNameNotFound, x.ErrorNo);
				Assert.Equal(new[] { "Pic1" }, x.ImageNames());
				// Removing Meta moves the later shapes down one place, so the text box is at index
				// 3 after reopening.
				Assert.Equal(picture + "|" + line + "|" + shape + "|" + textBox, Shapes(x));

				XlsxCore y = b.Reopen();
				Assert.Equal(picture + "|" + line + "|" + shape + "|" + textBox, Shapes(y));
				y.GetTextBoxData(3, 0, 0, ref text);
				Assert.Equal("Hello box", text.text);
			}
		}

		// 始点・終点のセルからのオフセット、幅・高さから、図形の位置（列・行と EMU のオフセット）を求める
		[Theory]
		[InlineData("B2", 100, 30, -1, -1, 40, 10, "2+20,2+10-2+60,2+20")]
		[InlineData("B2", 0, 0, -1, -1, 200, 50, "1+0,1+0-3+40,3+10")]
		[InlineData("B2:C3", 0, 0, 10, 5, -1, -1, "1+0,1+0-2+10,2+5")]
		[InlineData("B2:C3", -1, -1, 90, 25, -1, -1, "1+0,1+0-3+10,3+5")]
		[InlineData("D4:B2", -1, -1, -1, -1, -1, -1, "1+80,1+20-3+0,3+0 H V")]
		public void ShapeAnchors_FromCellOffsets(string cell, int sx, int sy, int ex, int ey, int width, int height, string expected)
		{
			using (ScratchBook b = new ScratchBook(ScratchBook.Make(new[] { Grid })))
			{
				// Rows traced: 100 right of B2 lands 20 into C (2+20). An end cell C3 with offsets
				// 10 and 5 gives 2+10,2+5, and 90 and 25 past C3 go 10 into D and 5 into row 4.
				// With no offsets, the reversed D4:B2 runs from B2's far corner (1+80,1+20) to
				// D4's near corner (3+0,3+0) and is flipped both ways.
				b.X.Cell(cell).AddShape(5, sx, sy, ex, ey, width, height, new DrawValue(), 0);
				Assert.EndsWith(" " + expected, Shape(b.X, 0));
			}
		}

		// 既にある画像・関係と重ならない rId と部品名、別のシート（sheetNo）への追加はそのシートの列幅で置く
		[Fact]
		public void AddedImages_GetFreshRelationshipIdsAndParts()
		{
			// The template already has a picture named Old using rId1 and image1.png in drawing1,
			// and sheet 2 already uses rId1 for its printer settings.
			string old = ScratchBook.Anchor(0, "<xdr:pic><xdr:nvPicPr><xdr:cNvPr id=\"2\" name=\"Old\"/><xdr:cNvPicPr/></xdr:nvPicPr><xdr:blipFill><a:blip r:embed=\"rId1\"/><a:stretch><a:fillRect/></a:stretch></xdr:blipFill><xdr:spPr><a:prstGeom prst=\"rect\"><a:avLst/></a:prstGeom></xdr:spPr></xdr:pic>");
			string sheet2 = "<sheetFormatPr defaultRowHeight=\"15\"/><cols><col min=\"1\" max=\"10\" width=\"20\" customWidth=\"1\"/></cols><sheetData/><pageSetup r:id=\"rId1\"/>";
			byte[] template = ScratchBook.Make(new[] { Grid + "<drawing r:id=\"rId1\"/>", sheet2 }, null, null, ScratchBook.Drawing(old).Concat(new object[] {
				"xl/drawings/_rels/drawing1.xml.rels", ScratchBook.Rels("rId1", "image", "../media/image1.png"),
				"xl/media/image1.png", File.ReadAllBytes(ScratchBook.Data("picture.png")),
				"xl/worksheets/_rels/sheet2.xml.rels", ScratchBook.Rels("rId1", "printerSettings", "../printerSettings/printerSettings1.bin"),
				"xl/printerSettings/printerSettings1.bin", new byte[220] }).ToArray());
			using (ScratchBook b = new ScratchBook(template))
			{
				XlsxCore x = b.X;
				// A null name is given a name, read back below as "図 2".
				x.Cell("B2").AddImage(ScratchBook.Data("picture.png"), -1, -1, -1, -1, 20, 20, new DrawValue(), 0, 0, null);
				// The 1 before the name puts this image on sheet 2. Its 20-wide columns hold all
				// 100 of the image's width inside column B (1+100).
				x.Cell("B2").AddImage(ScratchBook.Data("block.emf"), -1, -1, -1, -1, 100, 20, new DrawValue(), 0, 1, "OnSheet2");
				Assert.Equal(0, (int)x.ErrorNo);
				// A name already on the sheet is refused with DrawError.
				x.Cell("C3").AddImage(ScratchBook.Data("picture.png"), -1, -1, -1, -1, 20, 20, new DrawValue(), 0, 0, "Old");
				Assert.Equal(ErrorNo.DrawError, x.ErrorNo);

				XlsxCore y = b.Reopen();
				Assert.Equal(new[] { "Old", "図 2" }, y.ImageNames());
				y.SheetNo = 1;
				Assert.Equal(new[] { "OnSheet2" }, y.ImageNames());
				Assert.EndsWith(" 1+0,1+0-1+100,1+20", Shape(y, 0));
				// Ids and names skip those in use. The new picture gets rId2 and image2.png, and
				// sheet 2's drawing gets rId2 and drawing2.xml. The metafile becomes image3.emf.
				Assert.Contains("<Relationship Id=\"rId2\" Type=\"" + ScratchBook.Rel + "/image\" Target=\"../media/image2.png\" />", b.Part("xl/drawings/_rels/drawing1.xml.rels"));
				Assert.Contains("r:embed=\"rId2\"", b.Part("xl/drawings/drawing1.xml"));
				Assert.Contains("<Relationship Id=\"rId2\" Type=\"" + ScratchBook.Rel + "/drawing\" Target=\"../drawings/drawing2.xml\" />", b.Part("xl/worksheets/_rels/sheet2.xml.rels"));
				Assert.Contains("<drawing r:id=\"rId2\" />", b.Part("xl/worksheets/sheet2.xml"));
				Assert.Contains("Target=\"../media/image3.emf\"", b.Part("xl/drawings/_rels/drawing2.xml.rels"));
				Assert.Contains("<Override PartName=\"/xl/drawings/drawing2.xml\"", b.Part("[Content_Types].xml"));
			}
		}
	}
}

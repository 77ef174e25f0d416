/*
 * Runs PDFCreator on a workbook that TestBook saves to a temporary file, then reads the resulting
 * PDF back with PdfSharp to check page count, page size and encryption. xUnit builds a new
 * instance for each test, so each test gets fresh workbook and PDF names, and Dispose deletes
 * both.
 */
using System;
using System.Collections.Generic;
using System.IO;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using Xunit;

namespace JalvoRia.ExcelCreator.Xlsx.Tests
{
	public class PDFCreatorTests : IDisposable
	{
		readonly string book = TestBook.TempName(".xlsx");
		readonly string pdf = TestBook.TempName(".pdf");

		public PDFCreatorTests()
		{
			TestBook.Save(book);
		}

		public void Dispose()
		{
			File.Delete(book);
			File.Delete(pdf);
		}

		/// <summary>
		/// Opening an encrypted PDF without its password throws, and the password test relies on
		/// this.
		/// </summary>
		static PdfDocument Read(string file, string password = null)
		{
			return password == null ? PdfReader.Open(file, PdfDocumentOpenMode.Import) : PdfReader.Open(file, password, PdfDocumentOpenMode.Import);
		}

		// "Report" fits one A4 page, "Data" breaks after row 30: three portrait A4 pages.
		[Theory]
		[InlineData("file")]
		[InlineData("stream")]
		[InlineData("core")]
		public void SaveAs_WritesEverySheetPage(string source)
		{
			ErrorNo result;
			if (source == "file")
			{
				result = new PDFCreator(book).SaveAs(pdf);
			}
			else if (source == "stream")
			{
				using (var input = File.OpenRead(book))
				using (var output = File.Create(pdf))
					result = new PDFCreator(input, ExcelFileType.Excel2007).SaveAs(output);
			}
			else
			{
				// This source fills a copy of the template and converts the open book directly.
				// The copy gets its own temporary name, so deleting it afterwards leaves the
				// shared workbook alone.
				string output = TestBook.TempName(".xlsx");
				using (var core = TestBook.Open(TestBook.Template(), output))
				{
					TestBook.Fill(core);
					result = new PDFCreator(core).SaveAs(pdf);
					// Converting must leave the open book on its first sheet, "Report".
					Assert.Equal("Report", core.SheetName);
					core.CloseBook(false);
				}
				File.Delete(output);
			}

			Assert.Equal(ErrorNo.NOERROR, result);
			PdfDocument doc = Read(pdf);
			Assert.Equal(3, doc.PageCount);
			foreach (PdfPage page in doc.Pages)
			{
				// 595 by 842 points is portrait A4. The precision argument 0 compares the sizes
				// rounded to whole points.
				Assert.Equal(595, page.Width.Point, 0);
				Assert.Equal(842, page.Height.Point, 0);
			}
		}

		[Fact]
		public void SaveAs_UserPassword_PdfAsksForIt()
		{
			var creator = new PDFCreator(book);
			creator.PDFUserPassword = "secret";
			Assert.Equal(ErrorNo.NOERROR, creator.SaveAs(pdf));

			Assert.ThrowsAny<Exception>(() => Read(pdf));
			Assert.Equal(3, Read(pdf, "secret").PageCount);
		}

		// Progress reports each page as the header/footer fields &P and &N see it: numbered on across
		// the sheets, out of the pages of all sheets. A handler that sets Stop ends the save there.
		[Theory]
		[InlineData(0, ErrorNo.NOERROR, "1/3 2/3 3/3")]
		[InlineData(2, ErrorNo.SAVE_STOP, "1/3 2/3")]
		public void SaveAs_Progress_NumbersPagesAndStops(int stopAt, ErrorNo expected, string pages)
		{
			var seen = new List<string>();
			var creator = new PDFCreator(book);
			creator.Progress += (sender, e) =>
			{
				seen.Add(e.PageNumber + "/" + e.TotalPage);
				// Stop is set only on the page whose number equals stopAt. With 0 no page matches,
				// so all three pages are written. With 2, pages 1 and 2 are reported and the save
				// stops after page 2.
				e.Stop = e.PageNumber == stopAt;
			};

			Assert.Equal(expected, creator.SaveAs(pdf));
			Assert.Equal(pages, string.Join(" ", seen));
			// The PDF holds exactly the reported pages, so the page on which Stop was set is still
			// written.
			Assert.Equal(seen.Count, Read(pdf).PageCount);
		}

		[Theory]
		[InlineData(true, false)]
		[InlineData(false, true)]
		public void SaveAs_PathThatCannotBeOpened_GivesCantOpenFile(bool missingSource, bool missingFolder)
		{
			// A temp name that was never saved gives a missing workbook, and a file inside a
			// folder that was never created gives an output path that cannot be opened.
			string source = missingSource ? TestBook.TempName(".xlsx") : book;
			string output = missingFolder ? Path.Combine(TestBook.TempName(""), "out.pdf") : pdf;

			Assert.Equal(ErrorNo.ERROR_CANT_OPEN_FILE, new PDFCreator(source).SaveAs(output));
		}

		// The print area of "Data" (A1:B10) is one page instead of two.
		[Theory]
		[InlineData(false, 3)]
		[InlineData(true, 2)]
		public void SaveAs_ApplyPrintArea_PrintsOnlyTheArea(bool applyPrintArea, int pageCount)
		{
			var creator = new PDFCreator(book);
			creator.ApplyPrintArea = applyPrintArea;

			Assert.Equal(ErrorNo.NOERROR, creator.SaveAs(pdf));
			Assert.Equal(pageCount, Read(pdf).PageCount);
		}
	}
}

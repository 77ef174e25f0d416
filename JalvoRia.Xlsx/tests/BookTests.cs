/*
 * Exercises the workbook lifecycle of XlsxCore. It opens an embedded template from bytes or a
 * stream into a file or an output stream, saves with CloseBook, and switches between two open
 * books with SelectBook. It also refuses a second open or unreadable bytes, and adds, copies,
 * deletes, renames and activates sheets. Failures show as a -1 return and a value in ErrorNo. Most
 * tests confirm their results by opening the saved bytes again through TestBook.Open or
 * TestBook.Reopen.
 */
using System;
using System.IO;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class BookTests
	{
		/// <summary>
		/// The four forms cover a byte array and two streams, each with a file name. The
		/// "outStream" form passes the output stream in the file name's place, so its saved bytes
		/// are then taken from output.
		/// </summary>
		[Theory]
		[InlineData("bytes")]
		[InlineData("stream")]
		[InlineData("written stream")]
		[InlineData("outStream")]
		public void OpenBookEmbed_SavesAWorkbookThatOpensAgain(string form)
		{
			byte[] template = TestBook.Template();
			string file = TestBook.TempName();
			var output = new MemoryStream();
			var written = new MemoryStream();
			// After Write the stream position sits at its end; the "written stream" case still
			// expects OpenBookEmbed to return 0 and a workbook that opens again.
			written.Write(template, 0, template.Length);
			try
			{
				using (var book = new XlsxCore(800912677))
				{
					int rc = form == "bytes" ? book.OpenBookEmbed(file, template)
						: form == "stream" ? book.OpenBookEmbed(file, new MemoryStream(template))
						: form == "written stream" ? book.OpenBookEmbed(file, written)
						: book.OpenBookEmbed(output, template);
					Assert.Equal(0, rc);
					book.Cell("B2").Str = "saved";
					book.CloseBook(true);
					Assert.Equal(ErrorNo.NoError, book.ErrorNo);
				}
				// File.Delete in the finally block does not throw if that file is missing.
				byte[] saved = form == "outStream" ? output.ToArray() : File.ReadAllBytes(file);
				using (var s = TestBook.Open(saved))
					Assert.Equal("saved", s.Book.Cell("B2").Str);
			}
			finally
			{
				File.Delete(file);
			}
		}

		[Fact]
		public void OpenBookEmbedEx_SelectBookSwitchesBetweenOpenBooks()
		{
			using (var s = TestBook.Open(TestBook.Template()))
			{
				string second = TestBook.TempName();
				try
				{
					object info;
					// OpenBookEmbedEx returns 0 and hands back the second book in info; the next
					// Cell write then reaches that book.
					Assert.Equal(0, s.Book.OpenBookEmbedEx(second, new MemoryStream(TestBook.Template()), out info));
					s.Book.Cell("A1").Str = "second";
					// SelectBook(null) goes back to the book opened first; SelectBook(info) goes
					// to the second.
					s.Book.SelectBook(null);
					s.Book.Cell("A1").Str = "first";
					s.Book.SelectBook(info);
					Assert.Equal("second", s.Book.Cell("A1").Str);
					// CloseBookEx(true, info) saves the second book alone; the first stays open
					// with its "first" value.
					s.Book.CloseBookEx(true, info);
					s.Book.SelectBook(null);
					Assert.Equal("first", s.Book.Cell("A1").Str);
					using (var t = TestBook.Open(File.ReadAllBytes(second)))
						Assert.Equal("second", t.Book.Cell("A1").Str);
				}
				finally
				{
					File.Delete(second);
				}
			}
		}

		[Fact]
		public void OpenBookEmbed_RefusesASecondBookAndABrokenTemplate()
		{
			using (var s = TestBook.Open(TestBook.Template()))
			{
				// A second OpenBookEmbed on a book that is already open returns -1 with
				// AlreadyOpened.
				Assert.Equal(-1, s.Book.OpenBookEmbed(TestBook.TempName(), TestBook.Template()));
				Assert.Equal(ErrorNo.AlreadyOpened, s.Book.ErrorNo);
			}
			using (var book = new XlsxCore(800912677))
			{
				// Three bytes are not a workbook package, so the call gives -1 and
				// XLSXERR_OPEN_FROM_BEGGINIG.
				Assert.Equal(-1, book.OpenBookEmbed(TestBook.TempName(), new byte[] { 1, 2, 3 }));
				Assert.Equal(ErrorNo.XLSXERR_OPEN_FROM_BEGGINIG, book.ErrorNo);
			}
		}

		// LibreOffice writes <fileVersion appName="Calc"/> without lastEdited, no theme part, and hidden="false" on every row.
		[Fact]
		public void LibreOfficeWorkbook_OpensTakesANewSheetAndSaves()
		{
			using (var s = TestBook.Open(File.ReadAllBytes(Path.Combine("data", "libreoffice.xlsx"))))
			{
				// Pos takes column then row, so Pos(1, 1) is B2; GetRowHeight(0) is in points.
				Assert.Equal("a", s.Book.Pos(0, 0).Str);
				Assert.Equal(2, s.Book.Pos(1, 1).Long);
				Assert.Equal(12.8, s.Book.GetRowHeight(0));
				s.Book.AddSheet(1, -1);
				Assert.Equal(ErrorNo.NoError, s.Book.ErrorNo);
				s.Book.SheetNo = 1;
				s.Book.Cell("A1").Long = 7;
				TestBook.Reopen(s);
				Assert.Equal(2, s.Book.SheetCount);
				Assert.Equal("b", s.Book.Pos(0, 1).Str);
				s.Book.SheetNo = 1;
				Assert.Equal(7, s.Book.Cell("A1").Long);
			}
		}

		[Fact]
		public void Sheets_AddCopyDeleteRenameAndActivate()
		{
			using (var s = TestBook.Open(TestBook.Template()))
			{
				var b = s.Book;
				b.Cell("A1").Str = "origin";
				// DeleteSheet takes a start index and a count. A zero count here, and later
				// deleting all three sheets, are both refused with ArgumentError.
				b.DeleteSheet(0, 0);
				Assert.Equal(ErrorNo.ArgumentError, b.ErrorNo);
				b.AddSheet(2, -1);
				Assert.Equal(3, b.SheetCount);
				// The copy goes in at index 1, pushing the added sheets to 2 and 3; SheetNo2 finds
				// it by name regardless of case.
				b.CopySheet(0, 1, "Copy");
				Assert.Equal(ErrorNo.NoError, b.ErrorNo);
				Assert.Equal(4, b.SheetCount);
				Assert.Equal(1, b.SheetNo2("copy"));
				Assert.Equal("Copy", b.SheetName2(1));
				b.SheetNo = 2;
				b.SheetName = "Third";
				b.Cell("A1").Str = "third";
				// The order is now Sheet1, Copy, Third, Sheet3, so index 3 removes Sheet3.
				b.DeleteSheet(3, 1);
				Assert.Equal(3, b.SheetCount);
				Assert.Equal(-1, b.SheetNo2("Sheet3"));
				b.ActiveSheet = 2;
				TestBook.Reopen(s);
				b = s.Book;
				Assert.Equal(3, b.SheetCount);
				Assert.Equal(2, b.ActiveSheet);
				Assert.Equal(new[] { "Sheet1", "Copy", "Third" }, new[] { b.SheetName2(0), b.SheetName2(1), b.SheetName2(2) });
				b.SheetNo = 1;
				Assert.Equal("origin", b.Cell("A1").Str);
				b.SheetNo = 2;
				Assert.Equal("Third", b.SheetName);
				Assert.Equal("third", b.Cell("A1").Str);
				b.DeleteSheet(0, 3);
				Assert.Equal(ErrorNo.ArgumentError, b.ErrorNo);
			}
		}
	}
}

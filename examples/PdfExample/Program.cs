/*
 * Fills a workbook copied from the template with a title, three items and their amounts, saves it
 * beside the PDF as .xlsx, then converts that file to the PDF, returning 0 on success and 1 on any
 * failure.
 */
using System;
using System.IO;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;

/// <summary>
/// Fills a workbook from a template with the book class and converts it to PDF.
/// Usage: PdfExample [template.xlsx] [output.pdf]
/// </summary>
class Program
{
	static int Main(string[] args)
	{
		string template = args.Length > 0 ? args[0] : "template.xlsx";
		string pdf = Path.GetFullPath(args.Length > 1 ? args[1] : "example.pdf");
		// The workbook path follows the full PDF path, e.g. example.pdf becomes <current
		// folder>/example.xlsx.
		string xlsx = Path.ChangeExtension(pdf, ".xlsx");

		XlsxCreator book = new XlsxCreator();
		if (book.OpenBookEmbed(xlsx, File.ReadAllBytes(template)) != 0)
		{
			Console.Error.WriteLine("OpenBookEmbed: " + book.ErrorNo);
			return 1;
		}
		book.Pos(1, 1).Str = "Invoice";
		book.Pos(1, 1).Attr.FontPoint = 16;
		string[] items = { "Apples", "Oranges", "Grapes" };
		for (int i = 0; i < items.Length; i++)
		{
			book.Pos(1, i + 3).Str = items[i];
			// Amounts are (i + 1) * 120, so 120, 240 and 360, each sharing its item's second
			// coordinate.
			book.Pos(12, i + 3).Long = (i + 1) * 120;
		}
		book.Pos(1, 3, 12, 5).Attr.Box(BorderStyle.Thin, BoxType.LTCBOX, xlColor.Black);
		// The book is closed and disposed before PDFCreator opens the same xlsx path.
		book.CloseBook(true);
		book.Dispose();

		using (PDFCreator creator = new PDFCreator(xlsx))
		{
			ErrorNo result = creator.SaveAs(pdf);
			Console.WriteLine(pdf + ": " + result);
			return result == ErrorNo.NOERROR ? 0 : 1;
		}
	}
}

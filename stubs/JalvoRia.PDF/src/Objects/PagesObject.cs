// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): the document's page list.
using System.Collections.Generic;

namespace JalvoRia.PDF.Objects
{
	/// <summary>The pages of a document, in the order they were created.</summary>
	public class PagesObject
	{
		Document document;
		List<PageObject> pages = new List<PageObject>();

		internal PagesObject(Document document)
		{
			this.document = document;
		}

		public int Count
		{
			get { return pages.Count; }
		}

		/// <summary>
		/// Adds a page at the end, A4 portrait until its PaperSize is set. The pages before it
		/// are finished: their drawing ends.
		/// </summary>
		public PageObject CreatePage()
		{
			Finish();
			PageObject page = new PageObject(document, document.pdf.AddPage());
			pages.Add(page);
			return page;
		}

		/// <summary>Ends the drawing on every page.</summary>
		internal void Finish()
		{
			foreach (PageObject page in pages)
			{
				page.Finish();
			}
		}
	}
}

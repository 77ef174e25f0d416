// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): one page, a PDFsharp page.
using System.Drawing;
using PdfSharp.Drawing;
using PdfSharp.Pdf;

namespace JalvoRia.PDF.Objects
{
	/// <summary>One page of a document.</summary>
	public class PageObject
	{
		Document document;
		PdfPage page;
		JalvoRia.PDF.Drawing.Graphics graphics;

		internal PageObject(Document document, PdfPage page)
		{
			this.document = document;
			this.page = page;
		}

		/// <summary>Width and height of the page in points (1/72 inch).</summary>
		public SizeF PaperSize
		{
			set
			{
				page.Width = XUnit.FromPoint(value.Width);
				page.Height = XUnit.FromPoint(value.Height);
			}
		}

		/// <summary>
		/// The page's drawing surface; each call returns the same one. Drawing starts at the
		/// first drawing call, so PaperSize and the surface's settings are set before it.
		/// </summary>
		public JalvoRia.PDF.Drawing.Graphics GetGraphics()
		{
			if (graphics == null)
			{
				graphics = new JalvoRia.PDF.Drawing.Graphics(document, page);
			}
			return graphics;
		}

		internal void Finish()
		{
			if (graphics != null)
			{
				graphics.Close();
			}
		}
	}
}

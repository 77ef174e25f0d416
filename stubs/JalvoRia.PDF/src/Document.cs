// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): the document, kept as a PDFsharp document.
using System;
using JalvoRia.PDF.Objects;
using PdfSharp.Pdf;

namespace JalvoRia.PDF
{
	/// <summary>
	/// A PDF document being built: its pages, the resources they share, the document
	/// information and the encryption. A Writer writes it out; Dispose releases it.
	/// </summary>
	public class Document : IDisposable
	{
		internal PdfDocument pdf = new PdfDocument();
		PagesObject pages;
		ResourcesObject resources = new ResourcesObject();
		InfoObject info = new InfoObject();

		public Document()
		{
			pages = new PagesObject(this);
		}

		/// <summary>The pages, in the order they were created.</summary>
		public PagesObject Pages
		{
			get { return pages; }
		}

		/// <summary>Fonts and pictures shared by all pages.</summary>
		public ResourcesObject Resources
		{
			get { return resources; }
		}

		/// <summary>Title, author and the other entries of the document information.</summary>
		public InfoObject Info
		{
			get { return info; }
		}

		/// <summary>
		/// Version in the file header, "1.x"; left null it is PDFsharp's, 1.7.
		/// </summary>
		public string Version { get; set; }

		/// <summary>Passwords and permissions; null writes an unencrypted file.</summary>
		public EncryptObject Encrypt { get; set; }

		/// <summary>
		/// End-user-defined character (EUDC) fonts: each entry is { font name, font file }.
		/// Characters of the private use area (U+E000 to U+F8FF) in text of that font are drawn
		/// with the file's glyphs; an entry whose font name is empty serves every font.
		/// </summary>
		public string[][] EUDCFiles { get; set; }

		public void Dispose()
		{
			pdf.Dispose();
		}
	}
}

// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): writes the document to a stream with PDFsharp.
using System.IO;
using JalvoRia.ExcelCreator;
using JalvoRia.PDF.Objects;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Security;

namespace JalvoRia.PDF
{
	/// <summary>
	/// Writes a document to a stream. The document can still be filled after the writer is
	/// made: the file is written by Close, with the information, version and encryption the
	/// document has then.
	/// </summary>
	public class Writer
	{
		Document document;
		Stream stream;

		public Writer(Document document, Stream stream)
		{
			this.document = document;
			this.stream = stream;
		}

		/// <summary>
		/// Ends the drawing of the pages made so far, so their contents are final and their
		/// drawing state is released. PDFsharp keeps the whole document until Close.
		/// </summary>
		public void Flush()
		{
			document.Pages.Finish();
		}

		/// <summary>
		/// Writes the whole file and closes the stream, also when writing fails (a document
		/// without pages cannot be written and throws).
		/// </summary>
		public void Close()
		{
			try
			{
				document.Pages.Finish();
				PdfDocument pdf = document.pdf;
				InfoObject info = document.Info;
				if (info.Title != null) pdf.Info.Title = info.Title;
				if (info.Author != null) pdf.Info.Author = info.Author;
				if (info.Subject != null) pdf.Info.Subject = info.Subject;
				if (info.Creator != null) pdf.Info.Creator = info.Creator;
				if (info.Producer != null) pdf.Info.Elements.SetString("/Producer", info.Producer);
				EncryptObject e = document.Encrypt;
				if (e != null && e.ownerKey != null)
				{
					PdfSecuritySettings s = pdf.SecuritySettings;
					s.UserPassword = e.userKey;
					s.OwnerPassword = e.ownerKey;
					if (e.PDFEncryptionType == PDFEncryptionType.NO40bit)
						pdf.SecurityHandler.SetEncryptionToV1();
					else
						pdf.SecurityHandler.SetEncryptionToV2With128Bits();
					s.PermitPrint = (e.PDFPermit & PDFPermit.Print) != 0;
					s.PermitFullQualityPrint = (e.PDFPermit & PDFPermit.Print) != 0;
					s.PermitModifyDocument = (e.PDFPermit & PDFPermit.Modify) != 0;
					s.PermitAssembleDocument = (e.PDFPermit & PDFPermit.Modify) != 0;
					s.PermitExtractContent = (e.PDFPermit & PDFPermit.Copy) != 0;
					s.PermitAnnotations = (e.PDFPermit & PDFPermit.Annotation) != 0;
					s.PermitFormsFill = (e.PDFPermit & PDFPermit.Annotation) != 0;
				}
				// 暗号化の設定が版を上げるので、版はその後で決める
				if (document.Version != null)
				{
					string[] v = document.Version.Split('.');
					pdf.Version = int.Parse(v[0]) * 10 + int.Parse(v[1]);
				}
				pdf.Save(stream, false);
			}
			finally
			{
				stream.Close();
			}
		}
	}
}

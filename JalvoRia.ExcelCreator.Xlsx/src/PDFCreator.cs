/*
 * Collects PDF output settings in fields and turns one workbook into a PDF through a Document and
 * a View. Each save copies the PDF settings onto the Document, lays out the workbook's sheets into
 * a new View via SetViewData, then has the View write the pages to the given stream. Pages saved
 * by the View raise PDFPageSaved, which is relayed as Progress and can carry a stop request back
 * to the View.
 */
using System;
using System.IO;
using System.Collections.Generic;
using JalvoRia.ExcelCreator;
using ImageType = JalvoRia.PDF.Objects.ImageObject.ImageType;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// Converts one workbook to PDF; a stream source is first copied to a work file, which is
	/// deleted after a save that asks for it, or on dispose.
	/// </summary>
	public class PDFCreator : IDisposable
	{
		public event CreatorProgressEventHandler Progress;
		private const string productName = "ExcelCreator 2012";
		private const string companyName = "JalvoRia Corp.";
		protected bool disposed;
		private string excelFileName;
		private bool doubleMode;

		private string pdfTitle = productName;
		private string pdfAuthor = companyName;
		private string pdfSubject;
		private string pdfApplication = productName;
		private string pdfProducer = productName;
		private ImageType pdfImageType;
		private string[] pdfEmbedFonts;
		/// <summary>
		/// Used as both the horizontal and vertical DPI of each View at save time; 960 unless
		/// changed.
		/// </summary>
		private int pdfQuality = 960;
		private int pdfPatternQuality;
		private string pdfOwnerPassword;
		private string pdfUserPassword;
		private PDFEncryptionType pdfEncryptionType = PDFEncryptionType.NO128bit;
		private PDFPermit pdfPermit;
		private bool pdfIsRegacyFontStyle;
		private string[][] pdfEudcFiles;
		
		private bool isReplaceYenSign=true;
		private bool applyPrintArea;

		private Document document;
		private ViewData viewData;
		private string workFileName;
		/// <summary>
		/// Handed as is to each View built by SavePDF; stays null unless CanvasImages is set.
		/// </summary>
		private List<CanvasImage> canvasImages;

		private XlsxCore xlsxCore;

		public PDFCreator(string sourceName)
		{
			excelFileName = sourceName;
			document = new Document();
			SetFileType();
		}

		public PDFCreator(Stream sourceStream, ExcelFileType excelFileType)
		{
			document = new Document();
			document.ExcelFileType = excelFileType;
			// Leaves excelFileName pointing at the copied work file, so later saves read the copy
			// and not the stream.
			CreateWorkFile(sourceStream);
		}

		/// <summary>
		/// XlsxCoreを使用するコンストラクタ.
		/// </summary>
		public PDFCreator(XlsxCore xlsxCore)
		{
			this.xlsxCore = xlsxCore;
			document = new Document();
			document.XlsxCore = xlsxCore;
			document.ExcelFileType=ExcelFileType.Excel2007;
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			// The disposed flag makes a second Dispose do nothing; the Document and work file are
			// released only when called with disposing true.
			if (!disposed)
			{
				if (disposing)
				{
					if (document != null)
					{
						document.Dispose();
					}
					DeleteWorkFile();
				}
				disposed = true;
			}
		}

		public string ExcelFileName
		{
			set
			{
				// Removes any work file copied from a stream before switching to the caller's
				// file; workFileName is cleared there, so the new file is never deleted by this
				// class.
				DeleteWorkFile();
				excelFileName = value;
				SetFileType();
			}
		}

		public bool DoubleMode
		{
			get { return doubleMode; }
			set { doubleMode = value; }
		}

		public string PDFTitle
		{
			get { return pdfTitle; }
			set { pdfTitle = value; }
		}

		public string PDFAuthor
		{
			get { return pdfAuthor; }
			set { pdfAuthor = value; }
		}

		public string PDFSubject
		{
			get { return pdfSubject; }
			set { pdfSubject = value; }
		}

		public string PDFApplication
		{
			get { return pdfApplication; }
			set { pdfApplication = value; }
		}

		public string PDFProducer
		{
			get { return pdfProducer; }
			set { pdfProducer = value; }
		}

		public ImageType PDFImageType
		{
			get { return pdfImageType; }
			set { pdfImageType = value; }
		}

		public string[] PDFEmbedFonts
		{
			get { return pdfEmbedFonts; }
			set
			{
				// A null value is ignored and keeps the previous array; otherwise the array is
				// copied, so later changes to the caller's array do not reach the saved settings.
				if (value != null)
				{
					pdfEmbedFonts = new string[value.Length];
					value.CopyTo(pdfEmbedFonts, 0);
				}
			}
		}

		public int PDFQuality
		{
			get { return pdfQuality; }
			set { pdfQuality = value; }
		}

		public int PDFPatternQuality
		{
			get { return pdfPatternQuality; }
			set { pdfPatternQuality = value; }
		}

		public bool IsReplaceYenSign
		{
			set { isReplaceYenSign = value; }
		}

		public string PDFOwnerPassword
		{
			get { return pdfOwnerPassword; }
			set { pdfOwnerPassword = value; }
		}

		public string PDFUserPassword
		{
			get { return pdfUserPassword; }
			set { pdfUserPassword = value; }
		}

		public PDFEncryptionType PDFEncryptionType
		{
			get { return pdfEncryptionType; }
			set { pdfEncryptionType = value; }
		}

		public PDFPermit PDFPermit
		{
			get { return pdfPermit; }
			set { pdfPermit = value; }
		}

		/// <summary>従来バージョン（バージョン5以前）のフォント属性に合わせる。（廃止予定）</summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public bool PDFIsRegacyFontStyle
		{
			get { return pdfIsRegacyFontStyle; }
			set { pdfIsRegacyFontStyle = value; }
		}
		
		// PDFで埋め込むEUDCのための設定項目
		public string[][] PDFEUDCFiles
		{
			set
			{
				if (value != null)
				{
					// Only the outer array is copied; the inner arrays are still shared with the
					// caller. Null keeps the previous value.
					pdfEudcFiles = new string[value.Length][];
					value.CopyTo(pdfEudcFiles, 0);
				}
			}
		}

		public bool ApplyPrintArea
		{
			set
			{
				applyPrintArea = value;
			}
		}

		public List<CanvasImage> CanvasImages
		{
			set
			{
				// The old list is the caller's own object, so clearing it empties the list the
				// caller passed earlier.
				if (canvasImages != null)
				{
					canvasImages.Clear();
				}
				canvasImages = value;
			}
		}

		public ErrorNo SaveAs(string fileName)
		{
			FileStream saveStream;
			// An ArgumentException from the path maps to ERROR_INVALID_PATH, and any other failure
			// while opening maps to ERROR_CANT_OPEN_FILE; in both cases nothing is written.
			try
			{
				saveStream = new FileStream(fileName, FileMode.Create);
			}
			catch (ArgumentException)
			{
				return ErrorNo.ERROR_INVALID_PATH;
			}
			catch
			{
				return ErrorNo.ERROR_CANT_OPEN_FILE;
			}
			// The file stream is handed to SavePDF and closed here when it returns.
			using (saveStream)
			{
				return SavePDF(saveStream, false);
			}
		}

		/// <summary>
		/// Same as SaveAs(string) but passes delete on, so the work file can be removed after
		/// writing.
		/// </summary>
		public ErrorNo SaveAs(string fileName, bool delete)
		{
			FileStream saveStream;
			try
			{
				saveStream = new FileStream(fileName, FileMode.Create);
			}
			catch (ArgumentException)
			{
				return ErrorNo.ERROR_INVALID_PATH;
			}
			catch
			{
				return ErrorNo.ERROR_CANT_OPEN_FILE;
			}
			using (saveStream)
			{
				return SavePDF(saveStream, delete);
			}
		}

		public ErrorNo SaveAs(Stream saveStream)
		{
			return SavePDF(saveStream, false);
		}
		public ErrorNo SaveAs(Stream saveStream, bool delete)
		{
			return SavePDF(saveStream, delete);
		}

		private ErrorNo SavePDF(Stream saveStream, bool delete)
		{
			// Settings are copied on every call, so changes made between saves apply to the next
			// one.
			document.DoubleMode = doubleMode;
			document.PDFAuthor = pdfAuthor;
			document.PDFApplication = pdfApplication;
			document.PDFEmbedFonts = pdfEmbedFonts;
			document.PDFImageType = pdfImageType;
			document.PDFProducer = pdfProducer;
			document.PDFQuality = pdfQuality;
			document.PDFPatternQuality = pdfPatternQuality;
			document.PDFSubject = pdfSubject;
			document.PDFTitle = pdfTitle;
			document.PDFOwnerPassword = pdfOwnerPassword;
			document.PDFUserPassword = pdfUserPassword;
			document.PDFEncryptionType = pdfEncryptionType;
			document.PDFPermit = pdfPermit;
			document.PDFEUDCFiles = pdfEudcFiles;
			document.PDFIsReplaceYenSign = isReplaceYenSign;
			document.PDFIsRegacyFontStyle = pdfIsRegacyFontStyle;
			document.PDFApplyPrintArea = applyPrintArea;
			document.PDFEUDCFiles = pdfEudcFiles;
			
			View view = new View();
			view.SetDpi(PDFQuality, PDFQuality);
			view.Document = document;
			view.CanvasImages = canvasImages;
			// A zero count means nothing could be laid out; it is reported as ERROR_CANT_OPEN_FILE
			// before the delete step, so any work file stays in place.
			int pageCount = SetViewData(view);
			if (pageCount == 0)
			{
				return ErrorNo.ERROR_CANT_OPEN_FILE;
			}

            // Subscribed only on this call's fresh View, so handlers from earlier saves do not
            // pile up.
            view.PDFPageSaved += view_PDFPageSaved;

			ErrorNo result = view.SavePDF(saveStream, pageCount);

			// The work file is deleted after a successful save only when delete is true; otherwise
			// it stays for a later save or dispose.
			if (delete)
			{
				DeleteWorkFile();
			}
			return result;
		}

		private int SetViewData(View view)
		{
			// The Document reads excelFileName and returns the number of ViewData entries, then is
			// closed before the View uses that ViewData.
			int pageCount = document.SetViewData(excelFileName);
			document.Close();

			if (pageCount == 0)
			{
				return 0;
			}

			List<PageData> printPages = null;
			// Each entry of document.ViewData is laid out into the View in order; printPages is
			// passed by ref and carried from one MakeItem call to the next.
			for (int sheetNo = 0; sheetNo < pageCount; sheetNo++)
			{
				view.MakeItem(document.ViewData[sheetNo], sheetNo, ref printPages);
				System.Threading.Thread.Sleep(1);
			}
            return pageCount;
		}

		private void SetFileType()
		{
			string extension = Path.GetExtension(excelFileName);
			// The comparison ignores case: "Book.XLS" gives Excel97, while ".xlsx", ".xlsm" or no
			// extension at all fall to Excel2007.
			if (String.Compare(extension, ".xls", true) == 0)
			{
				document.ExcelFileType = ExcelFileType.Excel97;
			}
			else
			{
				document.ExcelFileType = ExcelFileType.Excel2007;
			}
		}

        private void view_PDFPageSaved(object sender, PDFPageSavedEventArgs e)
        {
            // The page number, total and the View's current stop flag are carried into the
            // progress event.
            CreatorProgressEventArgs args = new CreatorProgressEventArgs(ProgressType.FinializingDocument, e.PageNumber, e.TotalPage, e.Stop);
            OnProgress(args);
            // A handler's stop request is copied back to the View's args; the flag is only ever
            // set here, never cleared.
            if (args.Stop)
            {
                e.Stop = true;
            }
        }

		private void CreateWorkFile(Stream sourceStream)
		{
			// A configured TemporaryPath gets a random file name inside it; otherwise
			// Path.GetTempFileName creates an empty temp file that the copy then overwrites.
			if(! String.IsNullOrEmpty(Document.TemporaryPath))
			{
				workFileName = Document.TemporaryPath + "\\" + Path.GetRandomFileName();
			}else{
				workFileName = Path.GetTempFileName();
			}
			try
			{
				// The stream is read from its current position into a buffer sized to its full
				// Length with one Read call, then written out in one piece.
				byte[] fileBuffer = new byte[sourceStream.Length];
				sourceStream.Read(fileBuffer, 0, (int)sourceStream.Length);
				
				FileStream workFilestream = new FileStream(workFileName, FileMode.Create);
				workFilestream.Write(fileBuffer, 0, fileBuffer.Length);
				workFilestream.Close();
			}
			catch
			{
			}

			excelFileName = workFileName;
		}

		private void DeleteWorkFile()
		{
			// workFileName is cleared after deleting, so repeated calls, such as a deleting save
			// followed by Dispose, touch the file only once.
			if (!string.IsNullOrEmpty(workFileName))
			{
				File.Delete(workFileName);
				workFileName = null;
			}
		}
		protected virtual void OnProgress(CreatorProgressEventArgs e)
		{
            // With no subscribers nothing is raised, and a Stop flag on the args stays as passed
            // in.
            if (Progress != null)
            {
                Progress(this, e);
            }
		}
	}
}

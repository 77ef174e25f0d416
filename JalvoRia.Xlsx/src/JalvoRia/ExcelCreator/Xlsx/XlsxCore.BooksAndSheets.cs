/*
 * Opens a workbook from a template held in a byte array or a stream, then works on the current
 * book's sheets, page setup, variable names and defined names. Each open overload writes the
 * template to a temporary file, initialises a book-info record and passes it to OpenBook. The
 * plain overloads use the shared workBookInfo and refuse a second open, while the Ex overloads
 * build a fresh XlsxBookInfo and hand it back so more than one book can be held. Every successful
 * copy of the template makes the opened record the current xlsxBookInfo, and the sheet and name
 * methods check IsValid and act on that record and its selected sheet. Errors are recorded through
 * SetError and shown by sentinel returns such as -1, (-1,-1), an empty string or null.
 */
namespace JalvoRia.ExcelCreator.Xlsx
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;

    public partial class XlsxCore : IDisposable
    {
        /// <summary>
        /// Passes a null password on to the full overload.
        /// </summary>
        public int OpenBookEmbed(string fileName, byte[] bytes)
        {
            return this.OpenBookEmbed(fileName, bytes, (string)null);
        }

        /// <summary>
        /// Opens the shared workBookInfo from template bytes. It returns -1 with AlreadyOpened if
        /// that record already holds book data, with TemplateNotFound for null bytes, or with the
        /// error WriteEmbedFile recorded if the temporary copy fails; otherwise it returns
        /// OpenBook's result, with fileName passed as OpenBook's first argument.
        /// </summary>
        public int OpenBookEmbed(string fileName, byte[] bytes, string password)
        {
            if (this.workBookInfo.xlsxBookData != null)
            {
                this.SetError(ErrorNo.AlreadyOpened);
                return -1;
            }
            if (bytes == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            if (!this.WriteEmbedFile(embedName, bytes))
            {
                return -1;
            }
            // InitBookInfo runs only after the template is on disk, so a failed copy leaves the
            // shared record as it was.
            this.InitBookInfo(this.workBookInfo);
            // The temporary template path is kept on the book info, and that same field is what
            // OpenBook receives as its template argument.
            this.workBookInfo.embedName = embedName;
            int result = this.OpenBook(fileName, this.workBookInfo.embedName, password, ref this.workBookInfo);
            // The shared record becomes current whatever OpenBook returned, so a failed open still
            // changes the current book.
            this.xlsxBookInfo = this.workBookInfo;
            return result;
        }

        /// <summary>
        /// Passes a null password on to the full stream overload.
        /// </summary>
        public int OpenBookEmbed(string fileName, Stream templateStream)
        {
            return this.OpenBookEmbed(fileName, templateStream, (string)null);
        }

        /// <summary>
        /// Works like the byte overload, except that the template is first read in full from
        /// templateStream by ReadTemplate.
        /// </summary>
        public int OpenBookEmbed(string fileName, Stream templateStream, string password)
        {
            if (this.workBookInfo.xlsxBookData != null)
            {
                this.SetError(ErrorNo.AlreadyOpened);
                return -1;
            }
            if (templateStream == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            // ReadTemplate reads from the start of the stream and then puts its position back, so
            // the caller's stream is left where it was.
            byte[] data = ReadTemplate(templateStream);
            if (!this.WriteEmbedFile(embedName, data))
            {
                return -1;
            }
            this.InitBookInfo(this.workBookInfo);
            this.workBookInfo.embedName = embedName;
            int result = this.OpenBook(fileName, this.workBookInfo.embedName, password, ref this.workBookInfo);
            this.xlsxBookInfo = this.workBookInfo;
            return result;
        }

        /// <summary>
        /// Passes a null password on to the full overload.
        /// </summary>
        public int OpenBookEmbed(Stream outStream, byte[] bytes)
        {
            return this.OpenBookEmbed(outStream, bytes, (string)null);
        }

        /// <summary>
        /// Works like the file-name overload, but no output path comes from the caller: the book is
        /// opened on a second temporary name, and outStream is stored on the current record after
        /// OpenBook.
        /// </summary>
        public int OpenBookEmbed(Stream outStream, byte[] bytes, string password)
        {
            if (this.workBookInfo.xlsxBookData != null)
            {
                this.SetError(ErrorNo.AlreadyOpened);
                return -1;
            }
            if (bytes == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            if (!this.WriteEmbedFile(embedName, bytes))
            {
                return -1;
            }
            // A second temporary name stands in for the output path as OpenBook's first argument.
            string outputName = this.GetTemporaryFileName();
            this.InitBookInfo(this.workBookInfo);
            this.workBookInfo.embedName = embedName;
            int result = this.OpenBook(outputName, this.workBookInfo.embedName, password, ref this.workBookInfo);
            this.xlsxBookInfo = this.workBookInfo;
            this.xlsxBookInfo.outStream = outStream;
            return result;
        }

        /// <summary>
        /// Passes a null password on to the full overload.
        /// </summary>
        public int OpenBookEmbed(Stream outStream, Stream templateStream)
        {
            return this.OpenBookEmbed(outStream, templateStream, (string)null);
        }

        /// <summary>
        /// Combines the two cases above: the template is read from templateStream, the book is
        /// opened on a temporary output name, and outStream is kept on the current record.
        /// </summary>
        public int OpenBookEmbed(Stream outStream, Stream templateStream, string password)
        {
            if (this.workBookInfo.xlsxBookData != null)
            {
                this.SetError(ErrorNo.AlreadyOpened);
                return -1;
            }
            if (templateStream == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            byte[] data = ReadTemplate(templateStream);
            if (!this.WriteEmbedFile(embedName, data))
            {
                return -1;
            }
            string outputName = this.GetTemporaryFileName();
            this.InitBookInfo(this.workBookInfo);
            this.workBookInfo.embedName = embedName;
            int result = this.OpenBook(outputName, this.workBookInfo.embedName, password, ref this.workBookInfo);
            this.xlsxBookInfo = this.workBookInfo;
            this.xlsxBookInfo.outStream = outStream;
            return result;
        }

        /// <summary>
        /// Passes a null password on to the full overload.
        /// </summary>
        public int OpenBookEmbedEx(string fileName, byte[] bytes, out object bookInfo)
        {
            return this.OpenBookEmbedEx(fileName, bytes, (string)null, out bookInfo);
        }

        /// <summary>
        /// Opens into a new XlsxBookInfo instead of the shared one, so there is no AlreadyOpened
        /// check and several books can be open at once. The new record is both made current and
        /// returned through bookInfo, and it can later be passed to SelectBook or CloseBookEx.
        /// </summary>
        public int OpenBookEmbedEx(string fileName, byte[] bytes, string password, out object bookInfo)
        {
            // bookInfo is cleared first, so each early -1 return leaves the out parameter null.
            bookInfo = null;
            if (bytes == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            if (!this.WriteEmbedFile(embedName, bytes))
            {
                return -1;
            }
            XlsxBookInfo info = new XlsxBookInfo();
            this.InitBookInfo(info);
            info.embedName = embedName;
            // info is passed by ref, so OpenBook may replace the record, and the lines below use
            // whatever it leaves there.
            int result = this.OpenBook(fileName, info.embedName, password, ref info);
            this.xlsxBookInfo = info;
            // The record is handed back even when OpenBook returned a failure code.
            bookInfo = info;
            return result;
        }

        /// <summary>
        /// Passes a null password on to the full overload.
        /// </summary>
        public int OpenBookEmbedEx(string fileName, Stream templateStream, out object bookInfo)
        {
            return this.OpenBookEmbedEx(fileName, templateStream, (string)null, out bookInfo);
        }

        /// <summary>
        /// Stream-template form of the Ex overload above; the template is read in full before the
        /// temporary copy is written.
        /// </summary>
        public int OpenBookEmbedEx(string fileName, Stream templateStream, string password, out object bookInfo)
        {
            bookInfo = null;
            if (templateStream == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            byte[] data = ReadTemplate(templateStream);
            if (!this.WriteEmbedFile(embedName, data))
            {
                return -1;
            }
            XlsxBookInfo info = new XlsxBookInfo();
            this.InitBookInfo(info);
            info.embedName = embedName;
            int result = this.OpenBook(fileName, info.embedName, password, ref info);
            this.xlsxBookInfo = info;
            bookInfo = info;
            return result;
        }

        /// <summary>
        /// Passes a null password on to the full overload.
        /// </summary>
        public int OpenBookEmbedEx(Stream outStream, byte[] bytes, out object bookInfo)
        {
            return this.OpenBookEmbedEx(outStream, bytes, (string)null, out bookInfo);
        }

        /// <summary>
        /// Ex form for stream output: the book is opened on a temporary output name, and outStream
        /// is set on the new record before it becomes current and is returned.
        /// </summary>
        public int OpenBookEmbedEx(Stream outStream, byte[] bytes, string password, out object bookInfo)
        {
            bookInfo = null;
            if (bytes == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            if (!this.WriteEmbedFile(embedName, bytes))
            {
                return -1;
            }
            string outputName = this.GetTemporaryFileName();
            XlsxBookInfo info = new XlsxBookInfo();
            this.InitBookInfo(info);
            info.embedName = embedName;
            int result = this.OpenBook(outputName, info.embedName, password, ref info);
            info.outStream = outStream;
            this.xlsxBookInfo = info;
            bookInfo = info;
            return result;
        }

        /// <summary>
        /// Passes a null password on to the full overload.
        /// </summary>
        public int OpenBookEmbedEx(Stream outStream, Stream templateStream, out object bookInfo)
        {
            return this.OpenBookEmbedEx(outStream, templateStream, (string)null, out bookInfo);
        }

        /// <summary>
        /// Ex form with both the template and the output as streams, following the same steps as
        /// the overload above.
        /// </summary>
        public int OpenBookEmbedEx(Stream outStream, Stream templateStream, string password, out object bookInfo)
        {
            bookInfo = null;
            if (templateStream == null)
            {
                this.SetError(ErrorNo.TemplateNotFound);
                return -1;
            }
            string embedName = this.GetTemporaryFileName();
            byte[] data = ReadTemplate(templateStream);
            if (!this.WriteEmbedFile(embedName, data))
            {
                return -1;
            }
            string outputName = this.GetTemporaryFileName();
            XlsxBookInfo info = new XlsxBookInfo();
            this.InitBookInfo(info);
            info.embedName = embedName;
            int result = this.OpenBook(outputName, info.embedName, password, ref info);
            info.outStream = outStream;
            this.xlsxBookInfo = info;
            bookInfo = info;
            return result;
        }

        /// <summary>
        /// Reads the whole stream into an array sized from Length, always starting at offset 0
        /// whatever the current position is, then seeks back to the saved position. The stream must
        /// support Length and Seek.
        /// </summary>
        private static byte[] ReadTemplate(Stream templateStream)
        {
            long position = templateStream.Position;
            byte[] data = new byte[(int)templateStream.Length];
            templateStream.Seek(0, SeekOrigin.Begin);
            // Read may return fewer bytes than asked, so the loop repeats until the array is full;
            // for example, 10000 bytes might come back as 4096, 4096 and 1808. n starts at 1 only
            // so the first test passes, and a read returning 0 ends the loop early, leaving the
            // rest of the array zero.
            for (int read = 0, n = 1; read < data.Length && n > 0; read += n)
            {
                n = templateStream.Read(data, read, data.Length - read);
            }
            templateStream.Seek(position, SeekOrigin.Begin);
            return data;
        }

        /// <summary>
        /// Creates or truncates embedName and writes every byte of data to it. Any exception is
        /// turned into TemporaryFileError and a false return, which the open methods pass on as -1.
        /// </summary>
        private bool WriteEmbedFile(string embedName, byte[] data)
        {
            try
            {
                using (FileStream stream = new FileStream(embedName, FileMode.Create))
                {
                    stream.Write(data, 0, data.Length);
                }
            }
            catch (Exception)
            {
                this.SetError(ErrorNo.TemporaryFileError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Closes the shared workBookInfo, not whichever record is current.
        /// </summary>
        public void CloseBook(bool closeMode)
        {
            this.CloseBook(closeMode, this.workBookInfo);
        }

        /// <summary>
        /// Closes the given record; anything that is not an XlsxBookInfo makes the cast throw.
        /// </summary>
        public void CloseBookEx(bool closeMode, object bookInfo)
        {
            this.CloseBook(closeMode, (XlsxBookInfo)bookInfo);
        }

        /// <summary>
        /// A null argument makes the shared workBookInfo current again, or sets NotOpened if there
        /// is none. Any other argument is cast and made current without checking whether it is
        /// open.
        /// </summary>
        public void SelectBook(object bookInfo)
        {
            if (bookInfo == null)
            {
                if (this.workBookInfo == null)
                {
                    this.SetError(ErrorNo.NotOpened);
                    return;
                }
                this.xlsxBookInfo = this.workBookInfo;
                return;
            }
            this.xlsxBookInfo = (XlsxBookInfo)bookInfo;
        }

        /// <summary>
        /// Sets page setup and then header and footer margins on the current sheet. Negative
        /// arguments are replaced with defaults, and orientation is passed as given. If the setup
        /// call fails, the margins are not touched.
        /// </summary>
        public void PageMode(int pageMode, int scale, int orientation, int headerMargin, int footerMargin)
        {
            if (!this.IsValid())
            {
                return;
            }
            // Each default is chosen separately, so for example a negative scale becomes 100 while
            // a given pageMode is kept.
            if (pageMode < 0)
            {
                pageMode = 9;
            }
            if (scale < 0)
            {
                scale = 100;
            }
            if (headerMargin < 0)
            {
                headerMargin = 13;
            }
            if (footerMargin < 0)
            {
                footerMargin = 13;
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return;
            }
            bool succeeded = this.xlsxBookInfo.xlsxSheetData.SetPageSetup(pageMode, scale, orientation, 0);
            if (!succeeded)
            {
                this.SetError(ErrorNo.OperationFailed);
                return;
            }
            // Header and footer margins are divided by 25.4 as doubles, so the default 13 becomes
            // about 0.512, and -1 is passed for the other four margins.
            succeeded = this.xlsxBookInfo.xlsxSheetData.SetPageMargins(-1d, -1d, -1d, -1d, headerMargin / 25.4, footerMargin / 25.4);
            if (!succeeded)
            {
                this.SetError(ErrorNo.OperationFailed);
            }
        }

        /// <summary>
        /// Inserts sheetCount new sheets. A negative insertPosition becomes -1 and is passed
        /// unchanged for every sheet, while a non-negative one is clamped and offset by the loop
        /// index so the new sheets stay in order.
        /// </summary>
        public void AddSheet(int sheetCount, int insertPosition)
        {
            if (!this.IsValid())
            {
                return;
            }
            if (sheetCount <= 0)
            {
                this.SetError(ErrorNo.ArgumentError);
                return;
            }
            if (insertPosition < 0)
            {
                insertPosition = -1;
            }
            // Positions past the end are clamped to the sheet count; with 5 sheets, position 9
            // becomes 5.
            if (this.xlsxBookInfo.xlsxBookData.GetSheetCount() < insertPosition)
            {
                insertPosition = this.xlsxBookInfo.xlsxBookData.GetSheetCount();
            }
            ErrorNo error = ErrorNo.NoError;
            bool created = false;
            for (int i = 0; i < sheetCount; i++)
            {
                // For example, position 2 with a count of 3 inserts at 2, then 3, then 4.
                created = this.xlsxBookInfo.xlsxBookData.CreateNewSheet(null, insertPosition == -1 ? insertPosition : insertPosition + i, null);
                if (!created)
                {
                    break;
                }
            }
            // The loop breaks on the first failure, so false here means a sheet was not created,
            // while any sheets made before it remain. On success SetError is called with NoError.
            if (!created)
            {
                error = ErrorNo.OperationFailed;
            }
            this.SetError(error);
        }

        /// <summary>
        /// Deletes deleteCount sheets starting at index sheetNo; a count of zero or less means 1.
        /// Deleting every sheet, or going past the end, is rejected with ArgumentError, so at least
        /// one sheet always remains.
        /// </summary>
        public void DeleteSheet(int sheetNo, int deleteCount)
        {
            if (!this.IsValid())
            {
                return;
            }
            int sheetCount = this.xlsxBookInfo.xlsxBookData.GetSheetCount();
            if (sheetNo < 0 || sheetNo >= sheetCount)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return;
            }
            if (deleteCount <= 0)
            {
                deleteCount = 1;
            }
            // With 5 sheets and sheetNo 3, a count of 2 passes because 3 + 2 = 5, but a count of 3
            // fails because 6 > 5.
            if (sheetCount == deleteCount || sheetNo + deleteCount > sheetCount)
            {
                this.SetError(ErrorNo.ArgumentError);
                return;
            }
            deleteCount = Math.Min(sheetCount - sheetNo, deleteCount);
            ErrorNo error = ErrorNo.NoError;
            // Each pass deletes one sheet at sheetNo and keeps that index; only a null sheet at
            // the index moves it on by one.
            for (int i = 0; i < deleteCount; i++)
            {
                JalvoRia.Xlsx.XlsxSheetData sheetData = this.xlsxBookInfo.xlsxBookData.SelectSheet(sheetNo);
                if (sheetData == null)
                {
                    sheetNo++;
                }
                else if (!this.xlsxBookInfo.xlsxBookData.DeleteSheet(sheetNo, 1))
                {
                    error = ErrorNo.ArgumentError;
                    break;
                }
            }
            // The current sheet is selected again by index. If the current index is now at or
            // beyond the new count, it moves to the last remaining sheet: with 5 sheets, deleting
            // 2 turns index 4 into 2. If that sheet cannot be selected, it falls back to sheet 0.
            // This runs even when the loop stopped on an error.
            if (this.xlsxBookInfo.sheetNo >= sheetCount - deleteCount)
            {
                this.xlsxBookInfo.sheetNo = sheetCount - deleteCount - 1;
                JalvoRia.Xlsx.XlsxSheetData currentSheet = this.xlsxBookInfo.xlsxBookData.SelectSheet(this.xlsxBookInfo.sheetNo);
                if (currentSheet == null)
                {
                    this.xlsxBookInfo.sheetNo = 0;
                    currentSheet = this.xlsxBookInfo.xlsxBookData.SelectSheet(this.xlsxBookInfo.sheetNo);
                }
                this.xlsxBookInfo.xlsxSheetData = currentSheet;
            }
            else
            {
                this.xlsxBookInfo.xlsxSheetData = this.xlsxBookInfo.xlsxBookData.SelectSheet(this.xlsxBookInfo.sheetNo);
            }
            this.SetError(error);
        }

        /// <summary>
        /// Copies the sheet at sheetNo, found by its name, to insertPosition; this is refused in
        /// Speed stream mode. An empty sheetName passes null as the new name to CopySheet, and a
        /// name longer than 31 characters is rejected.
        /// </summary>
        public void CopySheet(int sheetNo, int insertPosition, string sheetName)
        {
            if (!this.IsValid())
            {
                return;
            }
            if (this.streamMode == StreamMode.Speed)
            {
                this.SetError(ErrorNo.StreamModeError);
                return;
            }
            if (sheetNo < 0)
            {
                this.SetError(ErrorNo.ArgumentError);
                return;
            }
            JalvoRia.Xlsx.XlsxSheetData sheetData = this.xlsxBookInfo.xlsxBookData.SelectSheet(sheetNo);
            if (sheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return;
            }
            ErrorNo error = ErrorNo.NoError;
            string sourceName = sheetData.GetSheetName();
            if (string.IsNullOrEmpty(sheetName))
            {
                if (!this.xlsxBookInfo.xlsxBookData.CopySheet(sourceName, null, insertPosition))
                {
                    error = ErrorNo.CopySheetError;
                }
                this.SetError(error);
                return;
            }
            if (sheetName.Length > 31)
            {
                this.SetError(ErrorNo.ArgumentError);
                return;
            }
            if (!this.xlsxBookInfo.xlsxBookData.CopySheet(sourceName, sheetName, insertPosition))
            {
                error = ErrorNo.CopySheetError;
            }
            this.SetError(error);
        }

        /// <summary>
        /// Returns the name of the sheet at sheetNo, or an empty string when the state is not valid
        /// or there is no sheet at that index.
        /// </summary>
        public string SheetName2(int sheetNo)
        {
            if (!this.IsValid())
            {
                return "";
            }
            JalvoRia.Xlsx.XlsxSheetData sheetData = this.xlsxBookInfo.xlsxBookData.SelectSheet(sheetNo);
            if (sheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return "";
            }
            return sheetData.GetSheetName();
        }

        /// <summary>
        /// Returns the index of the first sheet whose name matches sheetName, ignoring case, so
        /// "sheet1" finds "Sheet1". It returns -1 for a null, empty or over-31-character name, or
        /// when nothing matches, and sets no error in those cases.
        /// </summary>
        public int SheetNo2(string sheetName)
        {
            if (!this.IsValid())
            {
                return -1;
            }
            if (string.IsNullOrEmpty(sheetName))
            {
                return -1;
            }
            if (sheetName.Length > 31)
            {
                return -1;
            }
            int sheetCount = this.xlsxBookInfo.xlsxBookData.GetSheetCount();
            for (int i = 0; i < sheetCount; i++)
            {
                JalvoRia.Xlsx.XlsxSheetData sheetData = this.xlsxBookInfo.xlsxBookData.SelectSheet(i);
                if (sheetData != null)
                {
                    string name = sheetData.GetSheetName();
                    if (string.Compare(name, sheetName, true) == 0)
                    {
                        return i;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// Returns the last position that holds data, using dataOnly = true.
        /// </summary>
        public Point MaxData(MaxEndPoint maxEndPoint)
        {
            return this.GetMaxPosition(maxEndPoint, true);
        }

        /// <summary>
        /// Returns the last used area, using dataOnly = false.
        /// </summary>
        public Point MaxArea(MaxEndPoint maxEndPoint)
        {
            return this.GetMaxPosition(maxEndPoint, false);
        }

        /// <summary>
        /// Asks the current sheet for its last position, and for MaxEndPoint.All makes a second
        /// GetLastPos call with the final flag true. Because x and y are passed by ref, that second
        /// call starts from the first call's result. Any failure, including Speed mode, returns
        /// (-1,-1).
        /// </summary>
        private Point GetMaxPosition(MaxEndPoint maxEndPoint, bool dataOnly)
        {
            if (!this.IsValid())
            {
                return new Point(-1, -1);
            }
            if (this.streamMode == StreamMode.Speed)
            {
                this.SetError(ErrorNo.StreamModeError);
                return new Point(-1, -1);
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return new Point(-1, -1);
            }
            int x = 0;
            int y = 0;
            if (!this.xlsxBookInfo.xlsxSheetData.GetLastPos(ref x, ref y, dataOnly, false))
            {
                this.SetError(ErrorNo.MaxPositionError);
                return new Point(-1, -1);
            }
            if (maxEndPoint == MaxEndPoint.All && !this.xlsxBookInfo.xlsxSheetData.GetLastPos(ref x, ref y, dataOnly, true))
            {
                this.SetError(ErrorNo.MaxPositionError);
                return new Point(-1, -1);
            }
            return new Point(x, y);
        }

        /// <summary>
        /// GetVarIndexPosition gives the first table slot and the number of entries for varName.
        /// index chooses among them: with start 10 and count 3, index 2 reads slot 12, and an index
        /// outside 0 to count-1 gives VarNameNotFound.
        /// </summary>
        public Point VarNamePos(string varName, int index)
        {
            if (!this.IsValid())
            {
                return new Point(-1, -1);
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return new Point(-1, -1);
            }
            int startIndex = -1;
            int count = -1;
            bool found = this.xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(varName, ref startIndex, ref count);
            if (!found || count == 0 || count <= index || index < 0)
            {
                this.SetError(ErrorNo.VarNameNotFound);
                return new Point(-1, -1);
            }
            JalvoRia.Xlsx.XlsxVarNameDef varNameDef = this.xlsxBookInfo.xlsxSheetData.GetVarNameDef(startIndex + index);
            if (varNameDef == null)
            {
                this.SetError(ErrorNo.VarNameNotFound);
                return new Point(-1, -1);
            }
            return new Point(varNameDef.sx, varNameDef.sy);
        }

        /// <summary>
        /// Looks up cellName as a defined name, first with the current sheet number as its local
        /// scope and then workbook-wide with localSheetId -1, so the loop runs at most twice. A
        /// match counts only if the first address of its formula lies on the current sheet. If
        /// neither pass matches, it returns (-1,-1) without setting an error.
        /// </summary>
        public Point NamePos(string cellName)
        {
            if (!this.IsValid())
            {
                return new Point(-1, -1);
            }
            if (string.IsNullOrEmpty(cellName))
            {
                return new Point(-1, -1);
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return new Point(-1, -1);
            }
            JalvoRia.Xlsx.DefinedNameKey key = new JalvoRia.Xlsx.DefinedNameKey();
            key.name = cellName;
            key.createMode = false;
            key.localSheetId = this.xlsxBookInfo.sheetNo;
            while (true)
            {
                int definedNameNo = this.xlsxBookInfo.xlsxBookData.SearchDefinedNameNo(key);
                if (definedNameNo >= 0)
                {
                    JalvoRia.Xlsx.CT_definedName definedName = this.xlsxBookInfo.xlsxBookData.GetDefinedName(definedNameNo);
                    if (definedName != null)
                    {
                        int sheetId = 1;
                        int x = -1;
                        int y = -1;
                        int width = -1;
                        int height = -1;
                        JalvoRia.Xlsx.FormulaCtrl formula = new JalvoRia.Xlsx.FormulaCtrl();
                        formula.AnalysString(definedName.nodeValue, null, this.xlsxBookInfo.xlsxBookData);
                        bool found = formula.GetFirstAddress(ref sheetId, ref x, ref y, ref width, ref height);
                        int currentSheetId = -1;
                        // When the sheetId text does not parse, TryParse sets currentSheetId to 0,
                        // not to the -1 it started with.
                        int.TryParse(this.xlsxBookInfo.xlsxSheetData.sheet.sheetId.value, out currentSheetId);
                        if (found && currentSheetId == sheetId)
                        {
                            return new Point(x, y);
                        }
                    }
                }
                // After the workbook-wide pass the search stops; otherwise the scope is widened
                // and the search runs again.
                if (key.localSheetId == -1)
                {
                    break;
                }
                key.localSheetId = -1;
            }
            return new Point(-1, -1);
        }

        /// <summary>
        /// Returns true only when the current sheet has at least one variable-name entry for
        /// varName. It sets an error only for Speed mode or a missing sheet.
        /// </summary>
        public bool VarCheck(string varName)
        {
            if (!this.IsValid() || string.IsNullOrEmpty(varName))
            {
                return false;
            }
            if (this.streamMode == StreamMode.Speed)
            {
                this.SetError(ErrorNo.StreamModeError);
                return false;
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return false;
            }
            int startIndex = -1;
            int count = -1;
            bool found = this.xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(varName, ref startIndex, ref count);
            if (!found || count == 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Counts the variable names on the current sheet index.
        /// </summary>
        public int VarNameCount()
        {
            return this.VarNameCount(this.xlsxBookInfo.sheetNo);
        }

        /// <summary>
        /// Returns the size of the sheet's variable-name table, which is also 0 on any error.
        /// </summary>
        public int VarNameCount(int sheetNo)
        {
            if (!this.IsValid())
            {
                return 0;
            }
            if (this.streamMode == StreamMode.Speed)
            {
                this.SetError(ErrorNo.StreamModeError);
                return 0;
            }
            JalvoRia.Xlsx.XlsxSheetData sheetData = this.xlsxBookInfo.xlsxBookData.SelectSheet(sheetNo);
            if (sheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return 0;
            }
            return sheetData.varName.searchTable.Count;
        }

        public CellPosition[] GetVarNames()
        {
            return this.GetVarNames(this.xlsxBookInfo.sheetNo);
        }

        /// <summary>
        /// Returns one CellPosition per variable-name table entry, in table order and with VarName
        /// filled in. It returns null rather than an empty array when the table is empty or on
        /// error.
        /// </summary>
        public CellPosition[] GetVarNames(int sheetNo)
        {
            if (!this.IsValid())
            {
                return null;
            }
            if (this.streamMode == StreamMode.Speed)
            {
                this.SetError(ErrorNo.StreamModeError);
                return null;
            }
            JalvoRia.Xlsx.XlsxSheetData sheetData = this.xlsxBookInfo.xlsxBookData.SelectSheet(sheetNo);
            if (sheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return null;
            }
            int count = sheetData.varName.searchTable.Count;
            if (count == 0)
            {
                return null;
            }
            List<CellPosition> positions = new List<CellPosition>();
            for (int i = 0; i < count; i++)
            {
                JalvoRia.Xlsx.XlsxVarNameDef varNameDef = sheetData.varName.searchTable[i];
                CellPosition position = new CellPosition(varNameDef.sx, varNameDef.sy);
                position.VarName = varNameDef.name;
                positions.Add(position);
            }
            return positions.ToArray();
        }

        /// <summary>
        /// Returns an array as long as the workbook's full defined-name list. Slot i holds a name
        /// only if it is local to the current sheet, or global with at least one area on the
        /// current sheet; other slots stay null. For example, with 3 names where only the second
        /// qualifies, the result is [null, "X", null].
        /// </summary>
        public string[] RangeNames()
        {
            if (!this.IsValid())
            {
                return null;
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return null;
            }
            int count = 0;
            JalvoRia.Xlsx.CT_workbook workbook = this.xlsxBookInfo.xlsxBookData.workbook;
            if (workbook != null && workbook.definedNames != null)
            {
                count = workbook.definedNames.GetMainChildCount();
            }
            if (count == 0)
            {
                return null;
            }
            string[] names = new string[count];
            for (int i = 0; i < count; i++)
            {
                JalvoRia.Xlsx.CT_definedName definedName = (JalvoRia.Xlsx.CT_definedName)workbook.definedNames.mainNodeList[i];
                // sheetId is worked out again on each pass because the global branch below
                // overwrites it with the parsed sheet id.
                int sheetId = this.xlsxBookInfo.xlsxSheetData.GetLocalSheetId();
                if (sheetId == definedName.internalLocalSheetId)
                {
                    names[i] = definedName.name.value;
                }
                else if (definedName.internalLocalSheetId == -1)
                {
                    // For a global name, the entry at the same index i is fetched through
                    // GetDefinedName and its formula is parsed to find its areas.
                    JalvoRia.Xlsx.CT_definedName globalName = this.xlsxBookInfo.xlsxBookData.GetDefinedName(i);
                    if (globalName != null)
                    {
                        int areaSheetId = 1;
                        int x = -1;
                        int y = -1;
                        int width = -1;
                        int height = -1;
                        JalvoRia.Xlsx.FormulaCtrl formula = new JalvoRia.Xlsx.FormulaCtrl();
                        formula.AnalysString(globalName.nodeValue, null, this.xlsxBookInfo.xlsxBookData);
                        int areaCount = 0;
                        int areaIndex = 0;
                        // The first GetAreaAddress call reads area 0 and also sets areaCount, so
                        // inside the loop only areas from index 1 on are fetched again.
                        bool found = formula.GetAreaAddress(areaIndex, ref areaCount, ref areaSheetId, ref x, ref y, ref width, ref height);
                        if (found && areaCount > 0)
                        {
                            for (areaIndex = 0; areaIndex < areaCount; areaIndex++)
                            {
                                if (areaIndex > 0)
                                {
                                    found = formula.GetAreaAddress(areaIndex, ref areaCount, ref areaSheetId, ref x, ref y, ref width, ref height);
                                }
                                sheetId = 0;
                                int.TryParse(this.xlsxBookInfo.xlsxSheetData.sheet.sheetId.value, out sheetId);
                                if (found && sheetId == areaSheetId)
                                {
                                    names[i] = definedName.name.value;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            return names;
        }

        public Rectangle[] NameRangePos(string cellName)
        {
            List<int> sheetNoList = new List<int>();
            return this.NameRangePos(cellName, false, ref sheetNoList);
        }

        /// <summary>
        /// Uses the same local-then-global lookup as NamePos and returns one rectangle per area of
        /// the name's formula. Areas on the current sheet are kept; areas on other sheets become
        /// (-1,-1,-1,-1) unless allSheet is set, in which case they are kept as well. A result is
        /// returned only if at least one area counted as valid, and otherwise null.
        /// </summary>
        public Rectangle[] NameRangePos(string cellName, bool allSheet, ref List<int> sheetNoList)
        {
            if (!this.IsValid())
            {
                return null;
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return null;
            }
            JalvoRia.Xlsx.DefinedNameKey key = new JalvoRia.Xlsx.DefinedNameKey();
            key.name = cellName;
            key.createMode = false;
            key.localSheetId = this.xlsxBookInfo.sheetNo;
            while (true)
            {
                int definedNameNo = this.xlsxBookInfo.xlsxBookData.SearchDefinedNameNo(key);
                if (definedNameNo >= 0)
                {
                    JalvoRia.Xlsx.CT_definedName definedName = this.xlsxBookInfo.xlsxBookData.GetDefinedName(definedNameNo);
                    if (definedName != null)
                    {
                        int areaSheetId = 1;
                        int x = -1;
                        int y = -1;
                        int width = -1;
                        int height = -1;
                        JalvoRia.Xlsx.FormulaCtrl formula = new JalvoRia.Xlsx.FormulaCtrl();
                        formula.AnalysString(definedName.nodeValue, null, this.xlsxBookInfo.xlsxBookData);
                        int areaCount = 0;
                        int areaIndex = 0;
                        int validCount = 0;
                        bool found = formula.GetAreaAddress(areaIndex, ref areaCount, ref areaSheetId, ref x, ref y, ref width, ref height);
                        if (found && areaCount > 0)
                        {
                            List<Rectangle> areas = new List<Rectangle>();
                            for (areaIndex = 0; areaIndex < areaCount; areaIndex++)
                            {
                                if (areaIndex > 0)
                                {
                                    found = formula.GetAreaAddress(areaIndex, ref areaCount, ref areaSheetId, ref x, ref y, ref width, ref height);
                                }
                                int sheetId = 0;
                                int.TryParse(this.xlsxBookInfo.xlsxSheetData.sheet.sheetId.value, out sheetId);
                                if (found && sheetId == areaSheetId)
                                {
                                    areas.Add(new Rectangle(x, y, width, height));
                                    validCount++;
                                }
                                else if (!allSheet)
                                {
                                    areas.Add(new Rectangle(-1, -1, -1, -1));
                                }
                                else
                                {
                                    areas.Add(new Rectangle(x, y, width, height));
                                    validCount++;
                                }
                                // Every area's sheet id is appended without clearing sheetNoList,
                                // so a local match with no usable area leaves its ids in the list
                                // before the global pass adds more.
                                sheetNoList.Add(areaSheetId);
                            }
                            if (validCount > 0)
                            {
                                return areas.ToArray();
                            }
                        }
                    }
                }
                if (key.localSheetId == -1)
                {
                    break;
                }
                key.localSheetId = -1;
            }
            return null;
        }

        /// <summary>
        /// Replaces one area of a defined name. The first area on the current sheet that exactly
        /// equals oldArea is rewritten with newArea; if no area matches, NameRangeError is set.
        /// </summary>
        public void ModifyRange(string cellName, Rectangle oldArea, Rectangle newArea)
        {
            if (!this.IsValid())
            {
                return;
            }
            if (this.xlsxBookInfo.xlsxSheetData == null)
            {
                this.SetError(ErrorNo.SheetNotFound);
                return;
            }
            // && binds tighter than ||, so the area is rejected when both width and height are
            // negative, or when either one is over its maximum; a width of -1 with a height of 5
            // passes.
            if (newArea.Width < 0 && newArea.Height < 0 || (newArea.Width > _MAX_COLUMN || newArea.Height > _MAX_ROW))
            {
                this.SetError(ErrorNo.NameRangeError);
                return;
            }
            // A -1 origin is moved to 0 when its size is given, so X -1 with width 3 becomes X 0.
            if (newArea.X == -1 && newArea.Width >= 0)
            {
                newArea.X = 0;
            }
            if (newArea.Y == -1 && newArea.Height >= 0)
            {
                newArea.Y = 0;
            }
            JalvoRia.Xlsx.DefinedNameKey key = new JalvoRia.Xlsx.DefinedNameKey();
            key.name = cellName;
            key.createMode = false;
            key.localSheetId = this.xlsxBookInfo.sheetNo;
            while (true)
            {
                int definedNameNo = this.xlsxBookInfo.xlsxBookData.SearchDefinedNameNo(key);
                if (definedNameNo >= 0)
                {
                    JalvoRia.Xlsx.CT_definedName definedName = this.xlsxBookInfo.xlsxBookData.GetDefinedName(definedNameNo);
                    if (definedName != null)
                    {
                        int areaSheetId = 1;
                        int x = -1;
                        int y = -1;
                        int width = -1;
                        int height = -1;
                        JalvoRia.Xlsx.FormulaCtrl formula = new JalvoRia.Xlsx.FormulaCtrl();
                        formula.AnalysString(definedName.nodeValue, null, this.xlsxBookInfo.xlsxBookData);
                        int areaCount = 0;
                        int areaIndex = 0;
                        // This walk ends when GetAreaAddress reports nothing found or zero areas,
                        // rather than by testing areaIndex against areaCount.
                        while (true)
                        {
                            bool found = formula.GetAreaAddress(areaIndex, ref areaCount, ref areaSheetId, ref x, ref y, ref width, ref height);
                            if (!found || areaCount == 0)
                            {
                                break;
                            }
                            int sheetId = 0;
                            int.TryParse(this.xlsxBookInfo.xlsxSheetData.sheet.sheetId.value, out sheetId);
                            if (sheetId == areaSheetId)
                            {
                                Rectangle area = new Rectangle(x, y, width, height);
                                if (area == oldArea)
                                {
                                    // The edit goes to definedName.formulaCtrl, not to the local
                                    // parser used for the search. The area is set, FlashString
                                    // writes the formula text back into nodeValue, that text is
                                    // parsed again so the parser and the text agree, and SetModify
                                    // marks the name as changed.
                                    definedName.formulaCtrl.SetAreaAddress(areaIndex, areaSheetId, newArea.X, newArea.Y, newArea.Width, newArea.Height);
                                    definedName.formulaCtrl.FlashString(ref definedName.nodeValue);
                                    definedName.formulaCtrl.AnalysString(definedName.nodeValue, null, ((JalvoRia.Xlsx.CT_workbook)definedName.parent.parent).xlsxBookData);
                                    definedName.SetModify();
                                    return;
                                }
                            }
                            areaIndex++;
                        }
                    }
                }
                if (key.localSheetId == -1)
                {
                    break;
                }
                key.localSheetId = -1;
            }
            // Reached only when neither the local nor the global name had an area equal to
            // oldArea.
            this.SetError(ErrorNo.NameRangeError);
        }
    }
}

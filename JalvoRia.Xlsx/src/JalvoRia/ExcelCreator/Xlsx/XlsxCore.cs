/*
 * XlsxCore holds one workbook description (XlsxBookInfo) and exposes properties that read and
 * change the selected worksheet of an xlsx book: sheet choice and naming, visibility and
 * protection flags, default font, grid, zoom, column widths, row heights and cell values. The
 * constructor creates the book info only when it is given the expected key. SheetNo stores the
 * chosen sheet in xlsxBookInfo.xlsxSheetData, and nearly every sheet-level member depends on it.
 * Cell-based members parse the shared cellString with CellToPosition, may resolve a variable-name
 * reference through the sheet's variable definitions, and then loop over each range and each
 * further cell part. Most members report failure through SetError, which ErrorNo reads back,
 * rather than throwing, and Dispose closes the owned book.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using System.Drawing.Imaging;
using JalvoRia.Xlsx;
using System.Threading;
using System.Security.AccessControl;
using System.Security.Principal;

namespace JalvoRia.ExcelCreator.Xlsx
{
    public partial class XlsxCore : IDisposable
    {
        #region Constants
        /// <summary>
        /// Upper length accepted by the TemporaryPath setter, matching the Windows MAX_PATH value
        /// of 260 characters.
        /// </summary>
        private const int _MAX_PATH = 260;
        private const int _MAX_FNAME = 256;
        private const int _SHEET_MAX = 3;
        private const int _ERROR_OPEN = -1;
        /// <summary>
        /// Longest keyword the Keyword setter accepts; a longer value is rejected with cmErrorData
        /// and the current keyword stays in place.
        /// </summary>
        private const int _MAX_KEYWORD = 64;
        private const int _MUTEX_WAIT_MSEC = 5000;
        private const int _MAX_CELL_POSITION = 256;
        /// <summary>
        /// Highest zero-based row index that the Str and Long setters accept; an xlsx sheet has
        /// 1,048,576 rows, so the last index is 1,048,575.
        /// </summary>
        private const int _MAX_ROW = 1048575;
        /// <summary>
        /// Highest zero-based column index that the Str and Long setters accept; an xlsx sheet has
        /// 16,384 columns, so the last index is 16,383.
        /// </summary>
        private const int _MAX_COLUMN = 16383;
        private const int _MAX_FORMAT = 255;
        /// <summary>
        /// The constructor compares its argument with this value, and any other value leaves the
        /// instance without book info.
        /// </summary>
        protected const int _COMPONENT_KEY = 800912677;
        private const int _MAX_PALETTE = 64;
        private const int _MAX_BUILTINFMT = 58;
        #endregion

        #region Variables
        /// <summary>
        /// Cell specification read by every cell-addressed property here. CellToPosition parses it
        /// on each access and may hand back a further part in nextCellName or a variable-name
        /// reference in refCellString.
        /// </summary>
        private string cellString = null;
        private CellMode cellMode;
        /// <summary>
        /// A -1 in every field means no position. The same convention appears in CellToPosition
        /// results: X or Y of -1 means no coordinate, and Width or Height of -1 means a single
        /// column or row.
        /// </summary>
        private Rectangle cellRectangle = new Rectangle(-1, -1, -1, -1);

        /// <summary>
        /// Book that all properties act on; the constructor points it at the same instance as
        /// workBookInfo.
        /// </summary>
        private XlsxBookInfo xlsxBookInfo = null;
        /// <summary>
        /// Book owned by this instance; Dispose closes it if open, terminates it and clears this
        /// field.
        /// </summary>
        private XlsxBookInfo workBookInfo = null;
        /// <summary>
        /// Default keyword, replaced only through the Keyword setter.
        /// </summary>
        private string keyword = "**";
        private bool clearVarNameFlg = true;
        private uint waitTimeout = 5000;
        /// <summary>
        /// Last status stored by SetError and exposed by ErrorNo; most members record failures here
        /// instead of throwing.
        /// </summary>
        private ErrorNo errorNo = ErrorNo.cmErrorNone;
        private string temporaryPath = null;
        #endregion

        #region private
        /// <summary>
        /// One mutex shared by every XlsxCore in the process, created by the static constructor; it
        /// stays null if creation throws UnauthorizedAccessException or ApplicationException,
        /// because those catches are empty.
        /// </summary>
        private static Mutex mutex;

        /// <summary>
        /// GlobalLock, GlobalUnlock and GlobalFree manage Win32 global memory handles; a handle
        /// locked with GlobalLock is unlocked with GlobalUnlock before it is freed with GlobalFree.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern IntPtr GlobalLock(
            IntPtr hMem
        );
        [DllImport("kernel32.dll")]
        private static extern bool GlobalUnlock(
            IntPtr hMem
        );
        [DllImport("kernel32.dll")]
        private static extern IntPtr GlobalFree(
            IntPtr hMem
        );
        /// <summary>
        /// DeviceCapabilities asks a printer driver for a capability; with a null output buffer it
        /// returns the number of items instead of filling the buffer.
        /// </summary>
        [DllImport("winspool.drv")]
        private static extern int DeviceCapabilities(
            string device,
            string port,
            int capability,
            IntPtr outputBuffer,
            IntPtr deviceMode
        );

        /// <summary>
        /// Standard DeviceCapabilities capability indices: DC_PAPERNAMES asks for paper-size names
        /// and DC_PAPERS for paper-size identifiers.
        /// </summary>
        private const int DC_PAPERNAMES = 16;
        private const int DC_PAPERS = 2;
        /// <summary>
        /// Set only when the constructor receives the matching key, and left at zero otherwise.
        /// </summary>
        private int componentKey;
        private int defaultColWidth;
        private int defaultCharWidth;

        private Color[] colorPalettes;
        /// <summary>
        /// When this is StreamMode.Necessary, every cell property here refuses variable-name
        /// references with cmErrorExtensionCONDITION.
        /// </summary>
        private StreamMode streamMode;
        #endregion

        /// <summary>
        /// Runs once per process before first use of the type and creates the shared mutex that all
        /// instances see.
        /// </summary>
        static XlsxCore()
        {
            bool mutexExists = false;
            // The process id in the name makes every instance in one process open the same mutex,
            // while separate processes get separate mutexes.
            string name = string.Format("XlsxCore8C{0}", System.Diagnostics.Process.GetCurrentProcess().Id);
            try
            {
                // The access rule grants the World SID Modify and Synchronize rights, which are
                // the rights needed to wait on the mutex and release it.
                MutexSecurity mutexSecurity = new MutexSecurity();
                MutexAccessRule mutexAccessRule1 = new MutexAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                    MutexRights.Modify | MutexRights.Synchronize, AccessControlType.Allow);
                mutexSecurity.AddAccessRule(mutexAccessRule1);
                // initiallyOwned is false, so creating the mutex does not acquire it; mutexExists
                // tells whether a mutex with this name already existed.
                mutex = new Mutex(false, name, out mutexExists, mutexSecurity);
            }
            catch (NotSupportedException)
            {
                // Fallback for platforms that do not support mutex access control: the same name
                // is used without a security descriptor.
                mutex = new Mutex(false, name);
            }
            catch (System.UnauthorizedAccessException)
            {
            }
            catch (ApplicationException)
            {
            }
        }


        /// <summary>
        /// Builds the working book only for the expected key; with any other key it returns at once
        /// and leaves xlsxBookInfo and workBookInfo null.
        /// </summary>
        public XlsxCore(int setKey)
        {
            if (setKey != _COMPONENT_KEY)
            {
                return;
            }
            componentKey = setKey;

            workBookInfo = new XlsxBookInfo();
            // The book info is initialised before it is exposed through xlsxBookInfo, so the
            // properties never see a half-built object.
            InitBookInfo(workBookInfo);
            // Both fields now refer to one object, and changes made through xlsxBookInfo are seen
            // by Dispose through workBookInfo.
            xlsxBookInfo = workBookInfo;
        }

        public void Dispose()
        {
            Dispose(true);
            // Cleanup is complete at this point, so the finalizer does not need to run for this
            // object.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Makes Dispose idempotent; a second call finds it true and does nothing.
        /// </summary>
        protected bool disposed = false;
        /// <summary>
        /// Disposeを行い、ブックに関連するリソースを開放します。
        /// </summary>
        /// <param name="disposing">
        ///  trueの場合、Dispose()から呼び出されたことを示す。<br />
        ///  falseの場合、デストラクタから呼び出されたことを示す。
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // すでにDisposeされていたら何もしない
            if (!this.disposed)
            {
                // Only the Dispose() path touches the book info, because on the finalizer path the
                // referenced objects may already have been finalized.
                if (disposing)
                {
                    if (workBookInfo != null)
                    {
                        // CloseBook runs only for a book that is actually open; a book in the
                        // NotOpen state goes straight to TermBookInfo.
                        if (workBookInfo.openMode != OpenMode.NotOpen)
                        {
                            CloseBook(false, workBookInfo);
                        }
                        TermBookInfo(workBookInfo);
                        // Clearing the field stops a later Dispose from terminating the same book
                        // info twice.
                        workBookInfo = null;
                    }
                }
                // Set on both paths, so once a finalizer has run, a later Dispose call also does
                // nothing.
                disposed = true;
            }
        }

        #region Property
        /// <summary>
        /// Write-only; the default of 5000 equals _MUTEX_WAIT_MSEC.
        /// </summary>
        public uint WaitTimeout
        {
            set
            {
                waitTimeout = value;
            }
        }

        /// <summary>
        /// Write-only; StreamMode.Necessary disables variable-name references in the cell
        /// properties below.
        /// </summary>
        public StreamMode StreamMode
        {
            set { streamMode = value; }
        }

        /// <summary>
        /// Returns the status of the most recent operation that called SetError.
        /// </summary>
        public ErrorNo ErrorNo
        {
            get { return errorNo; }
        }
        /// <summary>
        /// 現在アクティブなファイル名。
        /// </summary>
        public string OpenFileName
        {
            // Unlike most getters this one does not call IsValid; it returns "" and sets
            // cmErrorStream whenever no sheet is selected, even if a file name is known.
            get
            {
                if (xlsxBookInfo.xlsxSheetData == null)
                {
                    SetError(ErrorNo.cmErrorStream);
                    return "";
                }
                return xlsxBookInfo.fileName;
            }
        }

        public bool IsStream
        {
            get
            {
                // True whenever the book has an output stream set, regardless of whether a sheet
                // is selected.
                if (xlsxBookInfo.outStream != null) return true;
                return false;
            }
        }

        public string Keyword
        {
            set
            {
                // Null or empty input is ignored silently and leaves errorNo unchanged.
                if (string.IsNullOrEmpty(value)) return;
                if (value.Length > _MAX_KEYWORD)
                {
                    SetError(ErrorNo.cmErrorData);
                    return;
                }
                keyword = value;
                // Besides storing the keyword locally, it is passed on to XlsxVarName so that
                // later variable-name lookups use it.
                XlsxVarName.SetKeyWord(keyword);
            }
        }
        public VarInsertMode VarInsertMode
        {
            set
            {
                // The enum is stored as its integer value in XlsxVarName.insertMode.
                XlsxVarName.insertMode = (int)value;
            }
        }

        /// <summary>
        /// Excel2007ファイルを開いて更新を行った際の数式結果を初期化するかどうかを設定します。
        /// </summary>
        public bool InitFormulaAnswer
        {
            set
            {
                // Like most setters here, it does nothing when IsValid reports false.
                if (IsValid() == false) return;
                xlsxBookInfo.initFormulaAnswer = value;
            }
        }

        /// <summary>
        /// Excel2007ファイルを開けた際にブックを再計算するかどうかを設定します。
        /// </summary>
        public bool FullCalcOnload
        {
            set
            {
                if (IsValid() == false) return;
                xlsxBookInfo.fullCalcOnLoad = value;
            }
        }

        public bool ImageFileNonDeleteMode
        {
            set
            {
                if (IsValid() == false) return;
                // Forwards the flag to the book data and does not need a selected sheet.
                xlsxBookInfo.xlsxBookData.SetImageFileNonDeleteMode(value);
            }
        }

        /// <summary>
        /// 開いているワークシートの表示情報を取得します。
        /// </summary>
        public bool IsVisibleSheet
        {
            get
            {
                // When the instance is invalid or no sheet is selected, the sheet is reported as
                // visible.
                if (IsValid() == false) return true;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return true; }
                string state = xlsxBookInfo.xlsxSheetData.GetSheetState();
                if (state != null)
                {
                    // The comparison ignores case, so "hidden", "HIDDEN" and "veryHidden" all give
                    // false; a null state or any other text such as "visible" gives true.
                    if (string.Compare("hidden", state, true) == 0 || string.Compare("veryHidden", state, true) == 0)
                    {
                        return false;
                    }
                }
                return true;
            }
        }
        /// <summary>
        /// 開いているワークシートの保護情報取得します。
        /// </summary>
        public bool IsProtectedSheet
        {
            get
            {
                // Reports protected (true) when the instance is invalid or no sheet is selected.
                if (!IsValid()) return true;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return true; }
                return xlsxBookInfo.xlsxSheetData.GetProtectedSheet();
            }
        }

        public string TemporaryPath
        {
            set
            {
                // Null or empty input is ignored; strings longer than _MAX_PATH (260) are rejected
                // with cmErrorData and the previous path is kept.
                if (string.IsNullOrEmpty(value)) return;
                if (value.Length > _MAX_PATH)
                {
                    SetError(ErrorNo.cmErrorData);
                    return;
                }
                temporaryPath = value;
            }
        }
        /// <summary>
        /// ワークシートのリネーム、移動、コピー等を行った際に参照修正をするかどうかを設定/取得します。
        /// </summary>
        public bool ChangeRefSheetAddress
        {
            get
            {
                // Returns false when the instance is invalid but true when no sheet is selected.
                if (IsValid() == false) return false;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return true; }
                return xlsxBookInfo.xlsxSheetData.GetChangeRefSheetFlg();
            }
            set
            {
                if (IsValid() == false) return;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return; }
                // The flag is stored on the selected sheet data, so each sheet keeps its own
                // setting.
                xlsxBookInfo.xlsxSheetData.SetChangeRefSheetFlg(value);
            }
        }
        /// <summary>
        /// 名前の定義情報格納方法を設定/取得します。
        /// </summary>
        public bool ChangeNameAddressMode
        {
            get
            {
                if (IsValid() == false) return false;
                // The getter needs a selected sheet, yet the value it returns lives on the book
                // data, and the setter needs no selected sheet.
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return true; }
                return xlsxBookInfo.xlsxBookData.isChangeName;
            }
            set
            {
                if (IsValid() == false) return;
                xlsxBookInfo.xlsxBookData.isChangeName = value;
            }
        }

        /// <summary>
        /// 選択中シートを設定します。
        /// </summary>
        public int SheetNo
        {
            set
            {
                // Negative indexes are rejected before the book is asked for the sheet.
                if (IsValid() == false) return;
                if (value < 0)
                {
                    SetError(ErrorNo.cmErrorData);
                    return;
                }
                // SelectSheet returns null for an index it cannot resolve, and in that case the
                // current selection is left untouched.
                XlsxSheetData xlsxSheetData = xlsxBookInfo.xlsxBookData.SelectSheet(value);
                if (xlsxSheetData == null)
                {
                    SetError(ErrorNo.cmErrorStream);
                    return;
                }
                // sheetNo and xlsxSheetData are updated together, so they keep naming the same
                // sheet.
                xlsxBookInfo.sheetNo = value;
                xlsxBookInfo.xlsxSheetData = xlsxSheetData;
                // A successful selection clears any earlier error.
                SetError(ErrorNo.cmErrorNone);
            }
        }
        /// <summary>
        /// 選択中シートのシート名を設定/取得します。
        /// </summary>
        public string SheetName
        {
            get
            {
                // Returns "" when the instance is invalid or no sheet is selected.
                if (IsValid() == false) return "";
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return ""; }
                return xlsxBookInfo.xlsxSheetData.GetSheetName();
            }
            set
            {
                if (IsValid() == false) return;
                if (string.IsNullOrEmpty(value)) return;
                // Excel limits sheet names to 31 characters; null or empty names are ignored and
                // longer ones are rejected.
                if (value.Length > 31)
                {
                    SetError(ErrorNo.cmErrorData);
                    return;
                }
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return; }
                xlsxBookInfo.xlsxSheetData.SetSheetName(value);
            }
        }
        /// <summary>
        /// スプレッドシート内のシートの数を取得します。
        /// </summary>
        public int SheetCount
        {
            get
            {
                // -1 signals an invalid instance, since a valid book reports a count of zero or
                // more.
                if (IsValid() == false) return -1;
                return xlsxBookInfo.xlsxBookData.GetSheetCount();
            }
        }

        /// <summary>
        /// ブックのアクティブシートを設定/取得します。
        /// </summary>
        public int ActiveSheet
        {
            get
            {
                if (IsValid() == false) return -1;
                // The active sheet is the sheet Excel shows on opening, which is separate from the
                // working sheet chosen through SheetNo.
                return xlsxBookInfo.xlsxBookData.GetActiveSheet();
            }
            set
            {
                if (IsValid() == false) return;
                // An index SelectSheet cannot resolve is ignored without setting an error.
                XlsxSheetData xlsxSheetData = xlsxBookInfo.xlsxBookData.SelectSheet(value);
                if (xlsxSheetData == null) return;
                // When the target tab is not selected and is not already the active sheet, every
                // sheet's tab selection is cleared first, so no earlier selection stays alongside
                // the new active sheet.
                if (xlsxSheetData.GetTabSelected() == false)
                {
                    int activeSheet = xlsxBookInfo.xlsxBookData.GetActiveSheet();
                    if (activeSheet != value)
                    {
                        int sheetCount = xlsxBookInfo.xlsxBookData.GetSheetCount();
                        for (int i = 0; i < sheetCount; i++)
                        {
                            // This loop reuses the local variable only; xlsxBookInfo.xlsxSheetData
                            // and sheetNo, the working sheet, stay unchanged.
                            xlsxSheetData = xlsxBookInfo.xlsxBookData.SelectSheet(i);
                            if (xlsxSheetData != null)
                            {
                                if (xlsxSheetData.GetTabSelected())
                                {
                                    xlsxSheetData.SetTabSelected(false);
                                }
                            }
                        }
                    }
                }
                // Runs in every case where the sheet was found, including when no tab selections
                // were cleared.
                xlsxBookInfo.xlsxBookData.SetActiveSheet(value);
            }
        }

        public bool TabSelected
        {
            set
            {
                if (IsValid() == false) return;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return;}
                // SetTabSelected returns false for a value it cannot apply, which is reported as
                // cmErrorData; success leaves errorNo unchanged.
                bool flg = xlsxBookInfo.xlsxSheetData.SetTabSelected(value);
                if (flg == false)
                {
                    SetError(ErrorNo.cmErrorData);
                }
            }
        }

        /// <summary>
        /// 標準のフォント名を設定します。
        /// </summary>
        public string DefaultFontName
        {
            set
            {
                if (IsValid() == false) return;
                if (string.IsNullOrEmpty(value)) return;
                // Names longer than 32 characters are rejected; null or empty names are ignored.
                if (value.Length > 32)
                {
                    SetError(ErrorNo.cmErrorData);
                    return;
                }
                // A size of 0 is passed with the new name, while DefaultFontPoint passes a null
                // name with its size, so each setter supplies only its own part of the default
                // font.
                xlsxBookInfo.xlsxBookData.SetDefaultFont(value, 0);
                xlsxBookInfo.defaultFontName = value;
                // The width fields held in xlsxBookInfo are zeroed because they were based on the
                // previous default font.
                xlsxBookInfo.defaultColWidth = 0;
                xlsxBookInfo.defaultCharWidth = 0;
            }
        }
        /// <summary>
        /// 標準のフォントサイズを設定します。
        /// </summary>
        public double DefaultFontPoint
        {
            set
            {
                if (IsValid() == false) return;
                // Accepts sizes from 1 to 409 points inclusive; values outside that range set
                // cmErrorData and change nothing.
                if (value < 1.0f || value > 409.0)
                {
                    SetError(ErrorNo.cmErrorData);
                    return;
                }
                // The font is changed on the book before the selected sheet is checked, so without
                // a selected sheet the size still changes but the default row height is not
                // updated.
                xlsxBookInfo.xlsxBookData.SetDefaultFont(null, value);
                xlsxBookInfo.defaultFontPoint = value;
                xlsxBookInfo.defaultColWidth = 0;
                xlsxBookInfo.defaultCharWidth = 0;
                // After the cached widths are zeroed, SetDefaultWidth refreshes the width values
                // for the new font size.
                SetDefaultWidth();
                // For 11 pt or more, the size is turned into whole pixels at 96/72 px per point,
                // raised by 20% and truncated, then turned back into points with 0.75; for 11 pt:
                // 11*96/72+0.5=15.17 gives 15 px, 15*1.2 gives 18, and 18*0.75 gives 13.5 pt.
                double newHeight = 0;
                // ここで現在のフォントサイズに合わせて、特定の行高さを共通化
                if (xlsxBookInfo.defaultFontPoint >= 11) // 11以上の場合
                {
                    // 1ポイント=96/72px
                    newHeight = ((int)(xlsxBookInfo.defaultFontPoint * 96.0 / 72.0 + 0.5));
                    // Excelの行高さの計算では、20%UP
                    newHeight = ((int)(newHeight * 1.2) * 0.75);
                }
                else
                {
                    // Below 11 pt the height is the truncated size plus 6, in pixels, times 0.75;
                    // for 10 pt: 16*0.75 gives 12 pt, and for 9.5 pt: 15*0.75 gives 11.25 pt.
                    newHeight = ((int)(xlsxBookInfo.defaultFontPoint + 6)) * 0.75;
                }
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return; }
                // Row index -1 addresses the sheet's default row height, the same value the
                // RowHeight getter falls back to.
                xlsxBookInfo.xlsxSheetData.SetRowHeight(-1, newHeight);
            }
        }

        /// <summary>
        /// シートの罫線（灰色の枠線）を表示するかどうかを設定します。
        /// </summary>
        public bool ModeGrid
        {
            set
            {
                if (IsValid() == false) return;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return;}
                // SetError always runs, so a successful call also clears an earlier error.
                ErrorNo errorNo1 = ErrorNo.cmErrorNone;
                if (xlsxBookInfo.xlsxSheetData.SetShowGridLines(value) == false)
                {
                    errorNo1 = ErrorNo.cmErrorData;
                }
                SetError(errorNo1);
            }
        }
        /// <summary>
        /// シートの表示倍率（％）を設定します。
        /// </summary>
        public int Zoom
        {
            set
            {
                if (IsValid() == false) return;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return;}
                ErrorNo errorNo1 = ErrorNo.cmErrorNone;
                // SetZoom decides which percentages are valid; a rejected value gives cmErrorData,
                // and success clears the error.
                if (xlsxBookInfo.xlsxSheetData.SetZoom(value) == false)
                {
                    errorNo1 = ErrorNo.cmErrorData;
                }
                SetError(errorNo1);
            }
        }
        /// <summary>
        /// 印刷のページ設定であるヘッダー、フッターの登録方法を設定します。
        /// </summary>
        public HeaderFooterMode HeaderFooterMode
        {
            set
            {
                // Unlike its neighbours this setter skips IsValid and checks only for a selected
                // sheet.
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return;}
                xlsxBookInfo.xlsxSheetData.SetHeaderFooterMode((int)value);
            }
        }
        /// <summary>
        /// シートの0値の表示有無を取得します。
        /// </summary>
        public bool IsDspZeros
        {
            get
            {
                if (IsValid() == false) return true;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return true; }
                // Reports true (zeros shown) when the instance is invalid or no sheet is selected.
                return xlsxBookInfo.xlsxSheetData.GetShowZeros();
            }
        }

        /// <summary>
        /// 列の幅（Point単位）を設定/取得します。
        /// </summary>
        public double ColWidth
        {
            get
            {
                if (IsValid() == false) return 0;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return 0; }
                string cellStr = this.cellString;
                string nextCellName = null;
                string refCellString = "";
                bool flg = false;
                // Only the first part of cellString is used; any further part returned in
                // nextCellName is ignored by this getter.
                Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref nextCellName, ref refCellString);

                if (!String.IsNullOrEmpty(refCellString))
                {
                    // refCellString is non-empty when the cell text names a variable instead of a
                    // coordinate, and such references are refused when streaming is required.
                    if (this.streamMode == StreamMode.Necessary)
                    {
                        SetError(ErrorNo.cmErrorExtensionCONDITION);
                        return 0;
                    }
                    int vno1, vno2;
                    vno1 = -1;
                    vno2 = -1;
                    // On success vno1 is the index of the first matching variable definition and
                    // vno2 the number of definitions; the setters below walk vno1 to vno1+vno2-1.
                    flg = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(refCellString, ref vno1, ref vno2);
                    if (flg == true)
                    {
                        XlsxVarNameDef vnDef = xlsxBookInfo.xlsxSheetData.GetVarNameDef(vno1);
                        // Only a definition that is not a text box moves the position; the
                        // rectangle then becomes relative to the variable's sx/sy cell.
                        if (vnDef.txtBoxId == 0 && vnDef.txBody == null)
                        {
                            rectangle.X += vnDef.sx;
                            rectangle.Y += vnDef.sy;
                        }
                    }
                    // A missing variable, or a variable with zero definitions, stops the read with
                    // cmErrorManualLineNotDefined.
                    if (flg == false || vno2 == 0) // varname not found or row width is zero 
                    {
                        SetError(ErrorNo.cmErrorManualLineNotDefined);
                        return 0;
                    }
                }
                // The read fails only when both X and Y are -1; a column width needs only X.
                if (rectangle.X == -1 && rectangle.Y == -1)
                {
                    SetError(ErrorNo.cmErrorCoordinates);
                    return 0;
                }
                double colWidth = -1.0;
                // colWidth starts at -1, so a column with no stored width stays negative after the
                // call.
                xlsxBookInfo.xlsxSheetData.GetColWidth(rectangle.X, ref colWidth);

                // A stored width of 0 is a hidden column and is returned as 0 without conversion.
                if (colWidth == 0)
                {
                    // 非表示設定のままで戻る。
                }
                else
                {
                    if (colWidth < 0)
                    {
                        // Index -1 asks the sheet for its default column width; if that is also
                        // unset, the book default from GetDefaultColWidth is divided by 256.
                        xlsxBookInfo.xlsxSheetData.GetColWidth(-1, ref colWidth);
                        if (colWidth < 0)
                        {
                            colWidth = GetDefaultColWidth() / 256;
                        }
                    }
                    // calculate excel pixel
                    double pixel = colWidth;
                    // This turns the stored width into the visible character width: from 1.625
                    // upward the 0.625 padding is removed (9.625 gives 9.0), and below it the
                    // value is divided by 1.625 (1.0 gives about 0.615).
                    if (colWidth >= 1.625)
                    {
                        pixel = colWidth - 0.625;
                    }
                    else if (colWidth > 0)
                    {
                        pixel = colWidth / 1.625;
                    }

                    // rounding point
                    long wk = (long)(((double)pixel * 100 + (colWidth < 0 ? -0.5 : 0.5)));
                    // The width is rounded half away from zero to two decimals, for example 8.4261
                    // becomes 843 hundredths and then 8.43.
                    colWidth = wk / 100.0;
                }
                return colWidth;
            }
            set
            {
                if (IsValid() == false) return;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return; }
                string cellStr = this.cellString;
                string nextCellName = null;
                string refCellString = "";
                bool flg = false;
                ErrorNo errorNo1 = ErrorNo.cmErrorNone;

                // Each pass handles one part of a multi-part cell specification; CellToPosition
                // returns the rest in nextCellName, and the loop ends when no part is left or a
                // write fails.
                do
                {
                    if (!String.IsNullOrEmpty(nextCellName))
                    {
                        cellStr = nextCellName;
                    }
                    // nextCellName is passed by ref and overwritten with the part after the
                    // current one, which the next pass picks up.
                    Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref nextCellName, ref refCellString);

                    if (!String.IsNullOrEmpty(refCellString))
                    {
                        if (this.streamMode == StreamMode.Necessary)
                        {
                            SetError(ErrorNo.cmErrorExtensionCONDITION);
                            return;
                        }
                        int vno1, vno2;
                        vno1 = -1;
                        vno2 = -1;
                        flg = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(refCellString, ref vno1, ref vno2);
                        if (flg == true)
                        {
                            XlsxVarNameDef vnDef = xlsxBookInfo.xlsxSheetData.GetVarNameDef(vno1);
                            if (vnDef.txtBoxId == 0 && vnDef.txBody == null)
                            {
                                rectangle.X += vnDef.sx;
                                rectangle.Y += vnDef.sy;
                            }
                        }
                        if (flg == false || vno2 == 0) // varname not found or row width is zero 
                        {
                            SetError(ErrorNo.cmErrorManualLineNotDefined);
                            return;
                        }
                        // refCellString is reset so that a later part is treated as a variable
                        // reference only if CellToPosition reports one again.
                        refCellString = "";
                    }

                    if (rectangle.X == -1 && rectangle.Y == -1)
                    {
                        SetError(ErrorNo.cmErrorCoordinates);
                        return;
                    }
                    // Width of -1 means a single column, so the loop below runs exactly once, for
                    // column X.
                    if (rectangle.Width == -1)
                    {
                        rectangle.Width = rectangle.X;
                    }
                    double width = value;
                    // This is the inverse of the getter's conversion: from 1 upward the 0.625
                    // padding is added (9 gives 9.625), between 0 and 1 the value is multiplied by
                    // 1.625 (0.5 gives 0.8125), and 0 or negatives pass through unchanged.
                    if (width >= 1.0)
                    {
                        width += 0.625;
                    }
                    else if (width > 0)
                    {
                        width += 0.625 * width;
                    }

                    // Columns X through Width inclusive all receive the same width; the first
                    // failure records cmErrorDateDevideZero and also ends the outer do-while.
                    for (int i = rectangle.X; i <= rectangle.Width; i++)
                    {
                        flg = xlsxBookInfo.xlsxSheetData.SetColWidth(i, width);
                        if (flg == false)
                        {
                            errorNo1 = ErrorNo.cmErrorDateDevideZero;
                            break;
                        }
                    }
                } while (!String.IsNullOrEmpty(nextCellName) && errorNo1 == ErrorNo.cmErrorNone);
                // A fully successful run clears any earlier error.
                SetError(errorNo1);
            }
        }
        /// <summary>
        /// 行の高さ（Point単位）を設定/取得します。
        /// </summary>
        public double RowHeight
        {
            get
            {
                if (IsValid() == false) return 0;
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return 0; }
                string cellStr = this.cellString;
                string nextCellName = null;
                string refCellString = "";
                bool flg = false;
                // As in ColWidth, only the first part of cellString is read, and a variable
                // reference moves the position by the definition's sx/sy.
                Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref nextCellName, ref refCellString);

                if (!String.IsNullOrEmpty(refCellString))
                {
                    if (this.streamMode == StreamMode.Necessary)
                    {
                        SetError(ErrorNo.cmErrorExtensionCONDITION);
                        return 0;
                    }
                    int vno1, vno2;
                    vno1 = -1;
                    vno2 = -1;
                    flg = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(refCellString, ref vno1, ref vno2);
                    if (flg == true)
                    {
                        XlsxVarNameDef vnDef = xlsxBookInfo.xlsxSheetData.GetVarNameDef(vno1);
                        if (vnDef.txtBoxId == 0 && vnDef.txBody == null)
                        {
                            rectangle.X += vnDef.sx;
                            rectangle.Y += vnDef.sy;
                        }
                    }
                    if (flg == false || vno2 == 0) // varname not found or row width is zero 
                    {
                        SetError(ErrorNo.cmErrorManualLineNotDefined);
                        return 0;
                    }
                }
                if (rectangle.X == -1 && rectangle.Y == -1)
                {
                    SetError(ErrorNo.cmErrorCoordinates);
                    return 0;
                }

                double rowHeight = 0;

                xlsxBookInfo.xlsxSheetData.GetRowHeight(rectangle.Y, ref rowHeight);
                // -1 means the row has no custom height, so the sheet default row height (index
                // -1) is returned instead.
                if (rowHeight == -1) // カスタム設定なし＝規定の値
                {
                    xlsxBookInfo.xlsxSheetData.GetRowHeight(-1, ref rowHeight);
                }
                return rowHeight;
            }
            set
            {
                if (IsValid() == false) return;
                // Negative heights are rejected before anything is written; 0 passes through to
                // SetRowHeight.
                if (value < 0) { SetError(ErrorNo.cmErrorData); return;}
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return;}
                string cellStr = this.cellString;
                string nextCellName = null;
                string refCellString = "";
                bool flg = false;
                ErrorNo errorNo1 = ErrorNo.cmErrorNone;

                do
                {
                    if (!String.IsNullOrEmpty(nextCellName))
                    {
                        cellStr = nextCellName;
                    }
                    Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref nextCellName, ref refCellString);

                    if (!String.IsNullOrEmpty(refCellString))
                    {
                        if (this.streamMode == StreamMode.Necessary)
                        {
                            SetError(ErrorNo.cmErrorExtensionCONDITION);
                            return;
                        }
                        int vno1, vno2;
                        vno1 = -1;
                        vno2 = -1;
                        flg = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(refCellString, ref vno1, ref vno2);
                        if (flg == true)
                        {
                            XlsxVarNameDef vnDef = xlsxBookInfo.xlsxSheetData.GetVarNameDef(vno1);
                            if (vnDef.txtBoxId == 0 && vnDef.txBody == null)
                            {
                                rectangle.X += vnDef.sx;
                                rectangle.Y += vnDef.sy;
                            }
                        }
                        if (flg == false || vno2 == 0) // varname not found or row width is zero 
                        {
                            SetError(ErrorNo.cmErrorManualLineNotDefined);
                            return;
                        }
                        refCellString = "";
                    }
                    if (rectangle.X == -1 && rectangle.Y == -1)
                    {
                        SetError(ErrorNo.cmErrorCoordinates);
                        return;
                    }
                    // Height of -1 means a single row, so only row Y is set; otherwise rows Y
                    // through Height inclusive are set.
                    if (rectangle.Height == -1)
                    {
                        rectangle.Height = rectangle.Y;
                    }

                    // The first row SetRowHeight refuses records cmErrorDateDevideZero, and this
                    // stops both the row loop and the part loop.
                    for (int i = rectangle.Y; i <= rectangle.Height; i++)
                    {
                        flg = xlsxBookInfo.xlsxSheetData.SetRowHeight(i, value);
                        if (flg == false)
                        {
                            errorNo1 = ErrorNo.cmErrorDateDevideZero;
                            break;
                        }
                    }
                } while (!String.IsNullOrEmpty(nextCellName) && errorNo1 == ErrorNo.cmErrorNone);

                SetError(errorNo1);
            }
        }

        /// <summary>
        /// 今アクティブなシートに指定したセル座標の値を設定/取得します。
        /// </summary>
        public string Str
        {
            get
            {
                if (IsValid() == false) return "";
                string buff = "";
                // カレントシートが無い場合は処理を抜ける
                if (xlsxBookInfo.xlsxSheetData == null)
                {
                    SetError(ErrorNo.cmErrorStream);
                    return buff;
                }
                string cellStr = this.cellString;
                string cellID = null;
                string nextCellName = null;
                // The two ref outputs are not used afterwards, so this getter reads only the
                // single cell at rectangle X/Y, with no variable-name lookup and no range.
                Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref cellID, ref nextCellName);
                CT_c readCell = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(rectangle.X, rectangle.Y);
                // A missing cell gives "" without calling SetError, so errorNo keeps its previous
                // value.
                if (readCell == null) return buff;

                XlsxCellValue val = new XlsxCellValue();
                readCell.GetCellValue(ref val);
                try
                {
                    switch (val.valueType)
                    {
                        case XlsxCellValueType.Int64:
                            buff = Convert.ToString(val.i64Val);
                            break;
                        case XlsxCellValueType.Long:
                            buff = Convert.ToString(val.lVal);
                            break;
                        case XlsxCellValueType.Double:
                            // Convert.ToString formats doubles with the current culture, so the
                            // decimal separator depends on the thread's culture settings.
                            buff = Convert.ToString(val.dblVal);
                            break;
                        case XlsxCellValueType.Error:
                            // In the Error type, lVal holds the code: -1 and 0 are the booleans
                            // TRUE and FALSE, 1 to 7 map to Excel's error literals, and any other
                            // code gives "".
                            switch (val.lVal)
                            {
                                case -1:
                                    buff = "TRUE";
                                    break;
                                case 0:
                                    buff = "FALSE";
                                    break;
                                case 1:
                                    buff = "#NULL!";
                                    break;
                                case 2:
                                    buff = "#DIV/0!";
                                    break;
                                case 3:
                                    buff = "#VALUE!";
                                    break;
                                case 4:
                                    buff = "#REF!";
                                    break;
                                case 5:
                                    buff = "#NAME?";
                                    break;
                                case 6:
                                    buff = "#NUM!";
                                    break;
                                case 7:
                                    buff = "#N/A";
                                    break;
                                default:
                                    buff = "";
                                    break;
                            }
                            break;
                        case XlsxCellValueType.String:
                        case XlsxCellValueType.DateString:
                            // Plain strings and date strings both come from val.s, while formula
                            // string results come from val.strVal.
                            buff = val.s;
                            break;
                        case XlsxCellValueType.FormulaS:
                            buff = val.strVal;
                            break;
                        default:
                            // Any other value type leaves the result empty.
                            return buff;
                    }
                }
                catch
                {
                    // A conversion failure is reported as cmErrorStringConvert and whatever buff
                    // holds at that point is returned.
                    SetError(ErrorNo.cmErrorStringConvert);
                }
                return buff;
            }
            set
            {
                if (IsValid() == false) return;
                // A null value is ignored, but an empty string is written like any other text.
                if (value == null) return;

                // カレントシートが無い場合は処理を抜ける
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return ;}
                // 一文字目にクオート（’）がついていると、クオートより後ろを取得する
                string setString = value;
                // A single leading apostrophe, Excel's text prefix, is removed, so "'123" is
                // stored as "123" and "'" becomes an empty string.
                if (setString.Length >= 1 && setString[0] == '\'')
                {
                    setString = setString.Substring(1);
                }

                string cellStr = this.cellString;
                string nextCellName = null;
                string refCellString = "";
                bool flg = false;
                ErrorNo errorNo1 = ErrorNo.cmErrorNone;
                // 次のセル指定の有無により、ループをかける

                do
                {
                    if (!String.IsNullOrEmpty(nextCellName))
                    {
                        cellStr = nextCellName;
                    }
                    // On the first pass nextCellName is null, so the whole cellString is parsed;
                    // later passes parse the remaining part it returned.
                    Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref nextCellName, ref refCellString);

                    if (!String.IsNullOrEmpty(refCellString))
                    {
                        if (this.streamMode == StreamMode.Necessary)
                        {
                            SetError(ErrorNo.cmErrorExtensionCONDITION);
                            return;
                        }
                        int vno1, vno2;
                        vno1 = -1;
                        vno2 = -1;
                        flg = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(refCellString, ref vno1, ref vno2);
                        if (flg == true)
                        {
                            // The value goes to every definition of the variable, vno1 to
                            // vno1+vno2-1, each placed at its own sx/sy offset from the rectangle.
                            for (int k = 0; k < vno2; k++)
                            {
                                XlsxVarNameDef vnDef = xlsxBookInfo.xlsxSheetData.GetVarNameDef(vno1 + k);

                                // Definitions with both a text-box id and a text body receive the
                                // text through the text box; every other definition writes to a
                                // cell.
                                if (vnDef.txtBoxId != 0 && vnDef.txBody != null)
                                {
                                    flg = vnDef.txBody.ChangeString(setString);
                                }
                                else
                                {
                                    // Text with a newline needs wrapping to show its lines, so the
                                    // cell's existing alignment is kept and only wrapText is
                                    // switched on.
                                    if (setString.Contains("\n"))
                                    {
                                        AlignmentKey alignmentKey = new AlignmentKey();
                                        int styleId = 0;
                                        CT_c readCell = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(vnDef.sx + rectangle.X, vnDef.sy + rectangle.Y);
                                        if (readCell != null)
                                        {
                                            styleId = readCell.internals;
                                        }
                                        CT_xf xf = xlsxBookInfo.xlsxBookData.GetXf(styleId);
                                        if (xf != null)
                                        {
                                            // Bit 0 of ApplyFlags marks that the style carries its
                                            // own alignment; without it, a default AlignmentKey
                                            // with only wrapText set is applied.
                                            if ((xf.xfKey.ApplyFlags & 1) != 0)
                                            {
                                                xf.xfKey.alignmentKey.CopyTo(ref alignmentKey);
                                            }
                                        }
                                        // SetAlignment is given a one-cell range, so only this
                                        // target cell changes.
                                        alignmentKey.wrapText = 1;
                                        xlsxBookInfo.xlsxSheetData.SetAlignment(vnDef.sx + rectangle.X, vnDef.sy + rectangle.Y, vnDef.sx + rectangle.X, vnDef.sy + rectangle.Y, alignmentKey);
                                    }
                                    // The numeric argument is 0 and the text goes in the string
                                    // argument, the reverse of the Long setter's call.
                                    flg = xlsxBookInfo.xlsxSheetData.WriteValue(vnDef.sx + rectangle.X, vnDef.sy + rectangle.Y, 0, setString);
                                }

                                if (flg == false)
                                {
                                    break;
                                }
                            }
                        }
                        // Any failed write in the variable path, or a variable that cannot be
                        // found, is reported as cmErrorManualLineNotDefined.
                        if (flg == false)
                        {
                            errorNo1 = ErrorNo.cmErrorManualLineNotDefined;
                        }
                        // Cleared so that the next part is checked for a variable reference
                        // afresh.
                        refCellString = "";
                    }
                    else
                    {
                        // The plain-cell path needs both coordinates and checks them against the
                        // zero-based sheet limits, for example column 16384 or row 1048576 fails
                        // with cmErrorCoordinates.
                        if (rectangle.X == -1 || rectangle.Y == -1 ||
                            rectangle.X > _MAX_COLUMN || rectangle.Y > _MAX_ROW)
                        {
                            SetError(ErrorNo.cmErrorCoordinates);
                            return;
                        }
                        // Rows form the outer loop and columns the inner one; a Height or Width of
                        // -1 limits that loop to the single starting row or column.
                        for (int i = rectangle.Y; i <= ((rectangle.Height == -1) ? rectangle.Y : rectangle.Height); i++)
                        {
                            for (int j = rectangle.X; j <= ((rectangle.Width == -1) ? rectangle.X : rectangle.Width); j++)
                            {
                                if (setString.Contains("\n"))
                                {
                                    AlignmentKey alignmentKey = new AlignmentKey();
                                    int styleId = 0;
                                    CT_c readCell = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(j, i);
                                    if (readCell != null)
                                    {
                                        styleId = readCell.internals;
                                    }
                                    CT_xf xf = xlsxBookInfo.xlsxBookData.GetXf(styleId);
                                    if (xf != null)
                                    {
                                        if ((xf.xfKey.ApplyFlags & 1) != 0)
                                        {
                                            xf.xfKey.alignmentKey.CopyTo(ref alignmentKey);
                                        }
                                    }
                                    alignmentKey.wrapText = 1;
                                    xlsxBookInfo.xlsxSheetData.SetAlignment(j, i, j, i, alignmentKey);
                                }
                                // The first failed write records cmErrorDateDevideZero; the break
                                // here ends the column loop, the check below ends the row loop,
                                // and the do-while condition ends the parts.
                                if (xlsxBookInfo.xlsxSheetData.WriteValue(j, i, 0, setString) == false)
                                {
                                    errorNo1 = ErrorNo.cmErrorDateDevideZero;
                                    break;
                                }
                            }
                            if (errorNo1 != ErrorNo.cmErrorNone)
                            {
                                break;
                            }
                        }
                    }
                } while (!String.IsNullOrEmpty(nextCellName) && errorNo1 == ErrorNo.cmErrorNone);
                // Clears the error after a complete success, or records the first failure found.
                SetError(errorNo1);
            }
        }
        /// <summary>
        /// 今アクティブなシートに指定したセル座標の値を設定/取得します。
        /// </summary>
        public int Long
        {
            get
            {
                int buff = 0;
                if (IsValid() == false) return buff;
                // カレントシートが無い場合は処理を抜ける
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return buff;}
                string cellStr = this.cellString;
                string cellId = null;
                string nextCellName = null;
                // As in Str, only the single cell at X/Y is read, and the two ref outputs are not
                // used.
                Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref cellId, ref nextCellName);

                CT_c readCell = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(rectangle.X, rectangle.Y);
                if (readCell == null) return buff;

                XlsxCellValue val = new XlsxCellValue();
                readCell.GetCellValue(ref val);
                try
                {
                    switch (val.valueType)
                    {
                        case XlsxCellValueType.Int64:
                            // Convert.ToInt32 throws OverflowException for 64-bit values outside
                            // the int range; the catch turns this into cmErrorStringConvert and 0
                            // is returned.
                            buff = Convert.ToInt32(val.i64Val);
                            break;
                        case XlsxCellValueType.Long:
                            buff = val.lVal;
                            break;
                        case XlsxCellValueType.Error:
                        case XlsxCellValueType.Double:
                            // Error-typed cells are read through dblVal like doubles, and
                            // Convert.ToInt32 rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
                            buff = Convert.ToInt32(val.dblVal);
                            break;
                        case XlsxCellValueType.String:
                            // Text is parsed with Convert.ToInt32, which returns 0 for a null
                            // string and throws for non-numeric text, so "abc" ends as
                            // cmErrorStringConvert.
                            buff = Convert.ToInt32(val.s);
                            break;
                        case XlsxCellValueType.FormulaS:
                            buff = Convert.ToInt32(val.strVal);
                            break;
                        default:
                            // DateString and other value types are not listed, so they return 0
                            // without an error.
                            return buff;
                    }
                }
                catch
                {
                    SetError(ErrorNo.cmErrorStringConvert);
                }
                return buff;
            }
            set
            {
                if (IsValid() == false) return;
                // カレントシートが無い場合は処理を抜ける
                if (xlsxBookInfo.xlsxSheetData == null) { SetError(ErrorNo.cmErrorStream); return;}

                string cellStr = this.cellString;
                string nextCellName = null;
                string refCellString = "";
                bool flg = false;
                ErrorNo errorNo1 = ErrorNo.cmErrorNone;
                // 次のセル指定の有無により、ループをかける

                do
                {
                    if (!String.IsNullOrEmpty(nextCellName))
                    {
                        cellStr = nextCellName;
                    }
                    Rectangle rectangle = CellToPosition(xlsxBookInfo.xlsxBookData, cellStr, ref nextCellName, ref refCellString);

                    if (!String.IsNullOrEmpty(refCellString))
                    {
                        if (this.streamMode == StreamMode.Necessary)
                        {
                            SetError(ErrorNo.cmErrorExtensionCONDITION);
                            return;
                        }
                        int vno1, vno2;
                        vno1 = -1;
                        vno2 = -1;
                        flg = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(refCellString, ref vno1, ref vno2);
                        if (flg == true)
                        {
                            for (int k = 0; k < vno2; k++)
                            {
                                XlsxVarNameDef vnDef = xlsxBookInfo.xlsxSheetData.GetVarNameDef(vno1 + k);

                                if (vnDef.txtBoxId != 0 && vnDef.txBody != null)
                                {
                                    // Text-box definitions receive the number as its ToString
                                    // text, while cell definitions receive the number itself.
                                    flg = vnDef.txBody.ChangeString(value.ToString());
                                }
                                else
                                {
                                    // The integer is passed with a null string, the reverse of the
                                    // Str setter, which passes 0 and its text.
                                    flg = xlsxBookInfo.xlsxSheetData.WriteValue(vnDef.sx + rectangle.X, vnDef.sy + rectangle.Y, value, null);
                                }

                                if (flg == false)
                                {
                                    break;
                                }
                            }
                        }
                        // Any failed write in the variable path, or an unknown variable, is
                        // reported as cmErrorManualLineNotDefined.
                        if (flg == false)
                        {
                            errorNo1 = ErrorNo.cmErrorManualLineNotDefined;
                        }
                        refCellString = "";
                    }
                    else
                    {
                        // The same coordinate and sheet-limit check as the Str setter: either
                        // coordinate -1 or beyond the last zero-based row or column fails.
                        if (rectangle.X == -1 || rectangle.Y == -1 ||
                            rectangle.X > _MAX_COLUMN || rectangle.Y > _MAX_ROW)
                        {
                            SetError(ErrorNo.cmErrorCoordinates);
                            return;
                        }
                        for (int i = rectangle.Y; i <= ((rectangle.Height == -1) ? rectangle.Y : rectangle.Height); i++)
                        {
                            for (int j = rectangle.X; j <= ((rectangle.Width == -1) ? rectangle.X : rectangle.Width); j++)
                            {
                                // Every cell in the range receives the same integer; the first
                                // refused write stops both loops and the outer do-while.
                                if (xlsxBookInfo.xlsxSheetData.WriteValue(j, i, value, null) == false)
                                {
                                    errorNo1 = ErrorNo.cmErrorDateDevideZero;
                                    break;
                                }
                            }
                            if (errorNo1 != ErrorNo.cmErrorNone)
                            {
                                break;
                            }
                        }
                    }
                } while (!String.IsNullOrEmpty(nextCellName) && errorNo1 == ErrorNo.cmErrorNone);
                // Clears the error after full success, or records the first failure found.
                SetError(errorNo1);
            }
        }
        #endregion
    }
}

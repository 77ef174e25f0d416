/*
 * Internal helpers for a workbook: drawing borders, turning packed colour values and theme colours
 * into RGB, creating, reading, opening and closing books, copying linked cell values into custom
 * properties, working out default column widths, and building page header and footer strings.
 * These helpers share the current book in xlsxBookInfo and report results through errorNo via
 * SetError. CreateBook, ReadBook and OpenBook close any open book first, hold the mutex while
 * loading, and select sheet 0. WriteBox and SetHeaderFooter then work on the selected sheet.
 * CloseBook optionally writes the book back and tears the state down.
 */
using System;
using System.Text;
using System.Drawing;
using System.IO;
using System.Security.Permissions;
using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator.Xlsx
{
	public partial class XlsxCore : IDisposable
	{
		/// <summary>
		/// Draws one border kind on the cells named by cellString, in the given style and colour.
		/// CellToPosition may leave a remainder in top. While it does, the loop feeds that
		/// remainder back as the next cell string, so a multi-part spec is handled one part per
		/// pass. The loop stops at the first part that fails, and the last error (or XLSXERR_OK) is
		/// stored.
		/// </summary>
		private void WriteBox(BorderStyle borderStyle, BoxType boxType, int borderColor)
		{
			if (!IsValid()) {
				return;
			}
			if (xlsxBookInfo.xlsxSheetData == null) {
				SetError(ErrorNo.XLSXERR_CREATE_SHEET);
				return;
			}
			string wcell = cellString;
			string top = "";
			string varName = "";
			ErrorNo err = ErrorNo.XLSXERR_OK;
			bool resSetBox = false;
			BorderDefine borderDefine = new BorderDefine();
			// A colour whose high byte is 112 (0x70) carries a palette index in its low 24 bits.
			// For example, 0x70000005 gives indexed 5, and index 0 is stored as auto. Any other
			// value is stored whole as RGB.
			if (IsIndex(borderColor)) {
				uint index = GetColorPal(borderColor);
				if (index == 0) {
					borderDefine.col.Set_auto(index);
				} else {
					borderDefine.col.Set_indexed(index);
				}
			} else {
				borderDefine.col.Set_rgb((uint)borderColor);
			}
			// The line style number is the high byte of borderStyle plus one.
			borderDefine.styleNo = GetLineType((int)borderStyle) + 1;
			do {
				if (!String.IsNullOrEmpty(top)) {
					wcell = top;
				}
				// Besides returning the rectangle, this fills top with any unprocessed remainder
				// and varName when the spec names a variable.
				Rectangle rect = CellToPosition(xlsxBookInfo.xlsxBookData, wcell, ref top, ref varName);
				if (!String.IsNullOrEmpty(varName)) {
					int varIndex = -1;
					int count = -1;
					// For a variable name, GetVarIndexPosition yields the first definition index
					// and the count of definitions. Each definition is drawn as a single cell at
					// the rectangle origin offset by its sx and sy. If count is zero, resSetBox
					// keeps the lookup result.
					resSetBox = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(varName, ref varIndex, ref count);
					if (resSetBox) {
						for (int i = 0; i < count; ++i) {
							XlsxVarNameDef varDef = xlsxBookInfo.xlsxSheetData.GetVarNameDef(varIndex + i);
							// Definitions with both a text box id and a text body get no border.
							if (varDef.txtBoxId != 0 && varDef.txBody != null) {
								continue;
							}
							int outCol1 = rect.X + varDef.sx;
							int outRow1 = rect.Y + varDef.sy;
							switch (boxType) {
								case BoxType.LTCBOX:
									resSetBox = xlsxBookInfo.xlsxSheetData.LtcLine(outCol1, outRow1, outCol1, outRow1, borderDefine);
									break;
								case BoxType.OVERLINE:
									resSetBox = xlsxBookInfo.xlsxSheetData.OverLine(outCol1, outRow1, outCol1, outRow1, borderDefine);
									break;
								case BoxType.UNDERLINE:
									resSetBox = xlsxBookInfo.xlsxSheetData.UnderLine(outCol1, outRow1, outCol1, outRow1, borderDefine);
									break;
								case BoxType.LEFTLINE:
									resSetBox = xlsxBookInfo.xlsxSheetData.LeftLine(outCol1, outRow1, outCol1, outRow1, borderDefine);
									break;
								case BoxType.RIGHTLINE:
									resSetBox = xlsxBookInfo.xlsxSheetData.RightLine(outCol1, outRow1, outCol1, outRow1, borderDefine);
									break;
								default:
									resSetBox = xlsxBookInfo.xlsxSheetData.BoxLine(outCol1, outRow1, outCol1, outRow1, borderDefine);
									break;
							}
							if (!resSetBox) {
								break;
							}
						}
					}
					// This one code covers both a failed lookup and a failed draw for any
					// definition.
					if (!resSetBox) {
						err = ErrorNo.XLSXERR_WRITE_VAR_NOT_FOUND;
					}
					// Cleared so the next pass does not reuse this name.
					varName = "";
				} else {
					// Width and Height hold the end column and end row, not sizes. When either is
					// -1, the end is set to the start, so a single cell becomes a one-cell range.
					if (rect.Height == -1) {
						rect.Height = rect.Y;
					}
					if (rect.Width == -1) {
						rect.Width = rect.X;
					}
					switch (boxType) {
						case BoxType.LTCBOX:
							resSetBox = xlsxBookInfo.xlsxSheetData.LtcLine(rect.X, rect.Y, rect.Width, rect.Height, borderDefine);
							break;
						case BoxType.OVERLINE:
							resSetBox = xlsxBookInfo.xlsxSheetData.OverLine(rect.X, rect.Y, rect.Width, rect.Height, borderDefine);
							break;
						case BoxType.UNDERLINE:
							resSetBox = xlsxBookInfo.xlsxSheetData.UnderLine(rect.X, rect.Y, rect.Width, rect.Height, borderDefine);
							break;
						case BoxType.LEFTLINE:
							resSetBox = xlsxBookInfo.xlsxSheetData.LeftLine(rect.X, rect.Y, rect.Width, rect.Height, borderDefine);
							break;
						case BoxType.RIGHTLINE:
							resSetBox = xlsxBookInfo.xlsxSheetData.RightLine(rect.X, rect.Y, rect.Width, rect.Height, borderDefine);
							break;
						default:
							resSetBox = xlsxBookInfo.xlsxSheetData.BoxLine(rect.X, rect.Y, rect.Width, rect.Height, borderDefine);
							break;
					}
					if (!resSetBox) {
						err = ErrorNo.XLSXERR_WRITE_CELL_INVALID;
					}
				}
			} while ((!String.IsNullOrEmpty(top) && err == ErrorNo.XLSXERR_OK));
			// Setting XLSXERR_OK on success also clears an earlier error.
			SetError(err);
		}

		/// <summary>
		/// The line type is the high byte of the value, using an arithmetic shift. For example,
		/// 0x03000000 gives 3.
		/// </summary>
		private int GetLineType(int val)
		{
			return val >> 24;
		}

		/// <summary>
		/// Keeps the low 24 bits, which hold either an RGB value or a palette index.
		/// </summary>
		public uint GetColorPal(int val)
		{
			return (uint)(val & 0xffffff);
		}

		/// <summary>
		/// Bits 24 to 30 of the value, with the top bit masked off.
		/// </summary>
		private int GetPattern(int val)
		{
			return (val >> 24) & 0x7f;
		}

		public bool IsIndex(int val)
		{
			if (val >> 24 != 112) {
				return false;
			}
			return true;
		}

		/// <summary>
		/// Resolves a stored colour definition to RGB by checking flag bits in priority order. Bit
		/// 8 or 16 means a theme colour, bit 4 an explicit RGB, and bit 1 a palette index, where
		/// index 0 is mapped to 64. Anything else gives palette 65 (white) for a foreground and 64
		/// (black, the out-of-range branch of GetPalette) otherwise.
		/// </summary>
		private uint GetColor(ColorDefine colorDefine, bool isFG)
		{
			if ((colorDefine.validFlgs & 8) != 0 || (colorDefine.validFlgs & 16) != 0) {
				int rgb = GetThemeSchemeColorFromThemeNo((int)colorDefine.theme);
				if (colorDefine.tint != 0) {
					int lummod, lumoff;
					// A positive tint gives a scaled value v and then 100000 - v. A negative tint
					// gives 0 and then 100000 - w, where w is the scaled magnitude. Both are
					// passed positionally, so the 100000-based figure arrives as lumMod.
					lummod = colorDefine.tint > 0 ? Tools.Round9(((int)(colorDefine.tint * 1000)), 10) * 1000 : 0;
					lumoff = colorDefine.tint < 0 ? Tools.Round9(((int)(colorDefine.tint * -1000)), 10) * 1000 : 0;
					if (lumoff == 0) {
						lumoff = 100000 - lummod;
					} else {
						lumoff = 100000 - lumoff;
					}
					// For a negative tint, lumOff reaches GetSchemeColor as zero, so the channels
					// are darkened. For a positive tint, v arrives as lumOff, so the channels are
					// moved toward white.
					return GetSchemeColor(Tools.GetColorRGB(rgb), lumoff, lummod);
				} else {
					// With no tint, the theme value is split as 0xRRGGBB and rebuilt through
					// Tools.RGB.
					byte r1 = (byte)((rgb >> 16) & 0xff);
					byte g1 = (byte)((rgb >> 8) & 0xff);
					byte b1 = (byte)(rgb & 0xff);
					return Tools.RGB(r1, g1, b1);
				}
			} else if ((colorDefine.validFlgs & 4) != 0) {
				byte r = (byte)((colorDefine.rgb >> 16) & 0xff);
				byte g = (byte)((colorDefine.rgb >> 8) & 0xff);
				byte b = (byte)(colorDefine.rgb & 0xff);
				return Tools.RGB(r, g, b);
			} else if ((colorDefine.validFlgs & 1) != 0) {
				return GetPalette((int)(colorDefine.indexed == 0 ? 64 : colorDefine.indexed));
			} else if ((colorDefine.validFlgs & 2) != 0) {
				return GetPalette(isFG ? 65 : 64);
			} else {
				return GetPalette(isFG ? 65 : 64);
			}
		}

		#region Theme Color
		/// <summary>
		/// Theme numbers are shifted up by one into the scheme index table. A negative number gives
		/// -1.
		/// </summary>
		private int GetThemeSchemeColorFromThemeNo(int themeNo)
		{
			if (themeNo < 0) {
				return -1;
			}
			return GetThemeSchemeColorFromIndex(themeNo + 1);
		}

		/// <summary>
		/// Indexes outside the scheme table give -1. Indexes 1, 2, 13 and 14 come from the fixed
		/// ST_SchemeColorVal table, and all others come from the book's theme colours.
		/// </summary>
		private int GetThemeSchemeColorFromIndex(int index)
		{
			if (index < 0 || index >= ST_SchemeColorVal.GetCount()) {
				return -1;
			}
			if (IsSysColorIndex(index)) {
				return ST_SchemeColorVal.GetColorFromIndex(index);
			}
			return xlsxBookInfo.xlsxBookData.themeSchemeColorVal[index];
		}

		private bool IsSysColorIndex(int color)
		{
			if (color == 2 || color == 14) {
				return true;
			}
			if (color == 1 || color == 13) {
				return true;
			}
			return false;
		}

		private uint GetSchemeColor(int schemeColor, int lumMod, int lumOff)
		{
			return GetSchemeColor(schemeColor, lumMod, lumOff, 0);
		}
		/// <summary>
		/// Applies luminance figures, scaled so that 100000 is 100%, to a scheme colour whose low
		/// byte is read as red and whose high byte is read as blue. Two inputs are answered from
		/// fixed values before any arithmetic. A zero lumMod returns the colour unchanged.
		/// </summary>
		private uint GetSchemeColor(int schemeColor, int lumMod, int lumOff, int shade)
		{
			if (schemeColor == 0xE1ECEE) {
				switch ((lumMod / 1000)) {
					case 10:
						return Tools.RGB(29, 27, 17);
					case 25:
						return Tools.RGB(074, 069, 042);
					case 50:
						return Tools.RGB(148, 139, 084);
					case 75:
						return Tools.RGB(197, 190, 151);
					case 90:
						return Tools.RGB(221, 217, 195);
					default:
						return Tools.RGB(238, 236, 225);
				}
			} else if (schemeColor == 0xFFFFFF && shade == 50000) {
				return Tools.RGB(188, 188, 188);
			}
			if (lumMod != 0) {
				// The figures are reduced to percents, so 75000 becomes 75.
				lumMod = (lumMod != 0 ? lumMod / 1000 : 0);
				lumOff = (lumOff != 0 ? lumOff / 1000 : 0);
				byte r = (byte)(schemeColor & 0xff);
				byte g = (byte)((schemeColor >> 8) & 0xff);
				byte b = (byte)((schemeColor >> 16) & 0xff);
				if (lumOff != 0) {
					// Each channel moves toward 255 by lumOff percent of the remaining gap,
					// rounded through Tools.Round9.
					r = (byte)((Tools.Round9(((int)(255 - r)) * lumOff, 100)) + r);
					g = (byte)((Tools.Round9(((int)(255 - g)) * lumOff, 100)) + g);
					b = (byte)((Tools.Round9(((int)(255 - b)) * lumOff, 100)) + b);
					return Tools.RGB(r, g, b);
				} else {
					// Each channel is scaled to lumMod percent. For example, with lumMod 75 and r
					// 200, the result is 200 - 200*25/100 = 150.
					r = (byte)(r - (r * (100 - lumMod) / 100));
					g = (byte)(g - (g * (100 - lumMod) / 100));
					b = (byte)(b - (b * (100 - lumMod) / 100));
					return Tools.RGB(r, g, b);
				}
			}
			return (uint)schemeColor;
		}
		#endregion Theme Color

		#region palette
		/// <summary>
		/// Index 65 is white, and any other index outside 0 to 63 is black. Otherwise the colour
		/// comes from colorPalettes if set, or from the default palette.
		/// </summary>
		public uint GetPalette(int index)
		{
			if (index == 65) {
				return Tools.RGB(0xff, 0xff, 0xff);
			} else if (index < 0 || index >= 64) {
				return Tools.RGB(0, 0, 0);
			}
			if (colorPalettes != null) {
				Int32 val = colorPalettes[index].ToArgb();
				// Reorders the ARGB value so that red lands in the low byte and blue in bits 16 to
				// 23. For example, 0xFF123456 becomes 0x563412.
				return (uint)(((int)((val >> 16) & 0xff)) | (val & 0xff00) | ((val << 16) & 0xff0000));
			} else {
				return Tools.GetDefaultPaletteRGB(index);
			}
		}
		#endregion

		#region tempfile
		/// <summary>
		/// With a temporary path set, a random name is joined to it and no file is created. Without
		/// one, Path.GetTempFileName creates an empty file and returns its name.
		/// </summary>
		private string GetTemporaryFileName()
		{
			if (!String.IsNullOrEmpty(temporaryPath)) {
				return temporaryPath + "\\" + Path.GetRandomFileName();
			}
			return Path.GetTempFileName();
		}
		#endregion

		internal void SetError(ErrorNo err)
		{
			// Negative codes are stored as their absolute value, so -5 is kept as 5.
			errorNo = (err >= 0) ? (ErrorNo)err : (ErrorNo)(-(int)err);
		}

		#region mutex
		/// <summary>
		/// A waitTimeout of int.MaxValue or more turns locking off, and MutexSet and MutexReset
		/// then both succeed without touching the mutex. Otherwise this waits up to the given
		/// milliseconds, converted to ticks. A timeout, an invalid handle or a null mutex gives
		/// false.
		/// </summary>
		private bool MutexSet(uint milliseconds)
		{
			if (waitTimeout >= int.MaxValue) {
				return true;
			}
			try {
				if (mutex.SafeWaitHandle.IsInvalid) {
					return false;
				}
				return mutex.WaitOne(new TimeSpan((long)((milliseconds * TimeSpan.TicksPerMillisecond))), false);
			} catch (NullReferenceException) {
				return false;
			}
		}

		/// <summary>
		/// Each book loader calls this on every return path reached after a successful MutexSet, so
		/// the lock is released on failure as well as on success.
		/// </summary>
		private bool MutexReset()
		{
			if (waitTimeout >= int.MaxValue) {
				return true;
			}
			try {
				if (mutex.SafeWaitHandle.IsInvalid) {
					return false;
				}
				mutex.ReleaseMutex();
			} catch (NullReferenceException) {
				return false;
			}
			return true;
		}
		#endregion

		#region book ctrl
		/// <summary>
		/// Starts a new empty book in bookInfo and returns 0, or -1 on failure. A null bookInfo
		/// returns -1 without setting an error. Name checks run before the lock, so their failures
		/// need no release. Failures after loading starts reset bookInfo through InitBookInfo.
		/// </summary>
		private int CreateBook(string fileName, int sheetMax, xlsxVersion fileVersion, ref XlsxBookInfo bookInfo)
		{
			if (bookInfo == null) {
				return -1;
			}
			if (bookInfo.openMode != OpenMode.NotOpen) {
				// Any open book is discarded first, because closeMode false skips writing.
				CloseBook(false, bookInfo);
			}
			Initialize(true);

			if (string.IsNullOrEmpty(fileName)) {
				SetError(ErrorNo.XLSXERR_FILENAME_EMPTY);
				return -1;
			}
			if (fileName.Length > 516) {
				SetError(ErrorNo.XLSXERR_FILENAME_TOOLONG);
				return -1;
			}
			// A sheet count of zero or less gives three sheets.
			if (sheetMax <= 0) {
				sheetMax = 3;
			}
			if (!MutexSet(waitTimeout)) {
				SetError(ErrorNo.XLSXERR_TIMEOUT_BUSY);
				return -1;
			}

			bookInfo.xlsxZip = new XlsxZip();
			bookInfo.xlsxBookData = new XlsxBookData();
			bookInfo.xlsxZip.streamMode = streamMode;
			bookInfo.xlsxZip.temporaryPath = temporaryPath;
			if (!bookInfo.xlsxZip.CreateXmlx((int)fileVersion)) {
				MutexReset();
				SetError(ErrorNo.XLSXERR_CREATE_ELEMENT);
				InitBookInfo(bookInfo);
				return -1;
			}

			// A negative fileVersion marks the book as strict.
			if ((int)fileVersion < 0) {
				bookInfo.xlsxBookData.isStrict = true;
			}

			if (!bookInfo.xlsxBookData.GetElementData(bookInfo.xlsxZip)) {
				MutexReset();
				SetError(ErrorNo.XLSXERR_CREATE_ELEMENT);
				InitBookInfo(bookInfo);
				return -1;
			}
			for (int index = 0; index < sheetMax; ++index) {
				bookInfo.xlsxBookData.CreateNewSheet(null, -1, null);
			}
			MutexReset();

			bookInfo.fileName = fileName;
			bookInfo.openMode = OpenMode.Create;
			// Sheet 0 becomes the current sheet, which later sheet calls require.
			bookInfo.xlsxSheetData = bookInfo.xlsxBookData.SelectSheet(0);
			return 0;
		}

		/// <summary>
		/// Loads an existing file in read-only mode, so CloseBook will not write it back.
		/// Exceptions thrown while loading or parsing are caught and reported as
		/// XLSXERR_CREATE_ELEMENT.
		/// </summary>
		private int ReadBook(string fileName, ref XlsxBookInfo bookInfo)
		{
			if (bookInfo == null) {
				return -1;
			}
			if (bookInfo.openMode != OpenMode.NotOpen) {
				CloseBook(false, bookInfo);
			}
			Initialize(true);

			if (string.IsNullOrEmpty(fileName)) {
				SetError(ErrorNo.XLSXERR_FILENAME_EMPTY);
				return -1;
			}
			if (fileName.Length > 516) {
				SetError(ErrorNo.XLSXERR_FILENAME_TOOLONG);
				return -1;
			}
			if (!MutexSet(waitTimeout)) {
				SetError(ErrorNo.XLSXERR_TIMEOUT_BUSY);
				return -1;
			}

			bookInfo.xlsxZip = new XlsxZip();
			bookInfo.xlsxBookData = new XlsxBookData();
			bookInfo.xlsxZip.streamMode = streamMode;
			bookInfo.xlsxZip.temporaryPath = temporaryPath;

			bool res = false;
			try {
				res = bookInfo.xlsxZip.LoadXmlx(fileName, null);
			} catch (Exception) {
			}
			if (!res) {
				MutexReset();
				SetError(ErrorNo.XLSXERR_CREATE_ELEMENT);
				InitBookInfo(bookInfo);
				return -1;
			}

			res = false;
			try {
				res = bookInfo.xlsxBookData.GetElementData(bookInfo.xlsxZip, clearVarNameFlg);
			} catch (Exception) {
			}
			if (!res) {
				MutexReset();
				SetError(ErrorNo.XLSXERR_CREATE_ELEMENT);
				InitBookInfo(bookInfo);
				return -1;
			}
			MutexReset();

			// The size of font 0 becomes defaultFontPoint, which SetDefaultWidth reads next, so
			// this order matters.
			CT_font fontDef = bookInfo.xlsxBookData.GetFont(0);
			if (fontDef != null) {
				FontKey fontKey = fontDef.fontKey;
				bookInfo.defaultFontPoint = fontKey.attr.sz;
			}

			SetDefaultWidth(bookInfo);

			bookInfo.fileName = fileName;
			bookInfo.openMode = OpenMode.Read;
			bookInfo.xlsxSheetData = bookInfo.xlsxBookData.SelectSheet(0);
			return 0;
		}

		/// <summary>
		/// Loads templateName when it is given and fileName otherwise, passing password to the
		/// loader. fileName is always kept as the later save target. The mode is TempEdit for a
		/// template and Edit without one, and load failures report XLSXERR_OPEN_FROM_BEGGINIG.
		/// </summary>
		private int OpenBook(string fileName, string templateName, string password, ref XlsxBookInfo bookInfo)
		{
			if (bookInfo == null) {
				return -1;
			}
			if (bookInfo.openMode != OpenMode.NotOpen) {
				CloseBook(false, bookInfo);
			}
			Initialize(true);

			if (string.IsNullOrEmpty(fileName)) {
				SetError(ErrorNo.XLSXERR_FILENAME_EMPTY);
				return -1;
			}
			if (fileName.Length > 516 || (!string.IsNullOrEmpty(templateName) && templateName.Length > 516)) {
				SetError(ErrorNo.XLSXERR_FILENAME_TOOLONG);
				return -1;
			}
			if (!MutexSet(waitTimeout)) {
				SetError(ErrorNo.XLSXERR_TIMEOUT_BUSY);
				return -1;
			}
			string loadName = string.IsNullOrEmpty(templateName) ? fileName : templateName;

			bookInfo.xlsxZip = new XlsxZip();
			bookInfo.xlsxBookData = new XlsxBookData();
			bookInfo.xlsxZip.streamMode = streamMode;
			bookInfo.xlsxZip.temporaryPath = temporaryPath;

			bool res = false;
			try {
				res = bookInfo.xlsxZip.LoadXmlx(loadName, password);
			} catch (Exception) {
			}
			if (!res) {
				MutexReset();
				SetError(ErrorNo.XLSXERR_OPEN_FROM_BEGGINIG);
				InitBookInfo(bookInfo);
				return -1;
			}

			res = false;
			try {
				res = bookInfo.xlsxBookData.GetElementData(bookInfo.xlsxZip, clearVarNameFlg);
			} catch (Exception) {
			}
			if (!res) {
				MutexReset();
				SetError(ErrorNo.XLSXERR_OPEN_FROM_BEGGINIG);
				InitBookInfo(bookInfo);
				return -1;
			}
			MutexReset();

			CT_font fontDef = bookInfo.xlsxBookData.GetFont(0);
			if (fontDef != null) {
				FontKey fontKey = fontDef.fontKey;
				bookInfo.defaultFontPoint = fontKey.attr.sz;
			}

			SetDefaultWidth(bookInfo);

			bookInfo.fileName = fileName;
			bookInfo.openMode = string.IsNullOrEmpty(templateName) ? OpenMode.Edit : OpenMode.TempEdit;
			bookInfo.xlsxSheetData = bookInfo.xlsxBookData.SelectSheet(0);
			return 0;
		}

		/// <summary>
		/// Tears down the book. With closeMode true and a mode other than Read, it first runs the
		/// optional formula steps, SetCustom, SetElementData and SaveXmlx, in that order. A
		/// SetCustom failure does not stop the save, but its error is kept.
		/// </summary>
		private void CloseBook(bool closeMode, XlsxBookInfo bookInfo)
		{
			if (!IsValid()) {
				return;
			}

			ErrorNo ret = ErrorNo.XLSXERR_OK;
			if (closeMode && bookInfo.openMode != OpenMode.Read) {
				if (bookInfo.initFormulaAnswer)	{
					bookInfo.xlsxBookData.InitFormulaAnswer();
				}
				if (bookInfo.fullCalcOnLoad) {
					bookInfo.xlsxBookData.FullCalcOnLoad();
				}
				ret = SetCustom(bookInfo) ? ErrorNo.XLSXERR_OK : ErrorNo.XLSXERR_CLOSE_WRITE_STREAM;
				bool res = bookInfo.xlsxBookData.SetElementData();
				if (!res) {
					ret = ErrorNo.XLSXERR_CLOSE_WRITE_STREAM;
				} else {
					res = bookInfo.xlsxZip.SaveXmlx(bookInfo.fileName);
					if (!res) {
						ret = ErrorNo.XLSXERR_CLOSE_WRITE_STREAM;
					}
				}
				// After saving, the whole saved file is read into one buffer and copied to
				// outStream. Any exception here replaces the result with XLSXERR_PARAM.
				if (bookInfo.outStream != null) {
					try {
						using (FileStream fs = new FileStream(bookInfo.fileName, FileMode.Open)) {
							byte[] buffer = new byte[fs.Length];
							fs.Read(buffer, 0, (int)fs.Length);
							bookInfo.outStream.Write(buffer, 0, (int)fs.Length);
						}
					} catch {
						ret = ErrorNo.XLSXERR_PARAM;
					}
				}
			}
			// The embedName file is deleted whether or not the book was written.
			if (!string.IsNullOrEmpty(bookInfo.embedName)) {
				File.Delete(bookInfo.embedName);
			}
			SetError(ret);
			TermBookInfo(bookInfo);
			Initialize(false);
		}
		/// <summary>
		/// Fills each custom property that has a link target with the value of the linked cell. A
		/// link of the form "Sheet!Cell" is matched by sheet name. Other links are tried as a
		/// workbook defined name, and failing that are parsed as a cell address on each sheet from
		/// index 0. The current sheet is restored at the end.
		/// </summary>
		private bool SetCustom(XlsxBookInfo bookInfo)
		{
			if (bookInfo.xlsxBookData.xlsxCustom == null) {
				return true;
			}
			XlsxSheetData sheetDef = null;
			int no = bookInfo.sheetNo;
			int count = bookInfo.xlsxBookData.xlsxCustom.GetCount();
			for (int index = 0; index < count; ++index) {
				CT_property prop = bookInfo.xlsxBookData.xlsxCustom.GetProperty(index);
				if (prop == null || !XlsxBaseAttr.IsValid(prop.linkTarget)) {
					continue;
				}
				string link = prop.linkTarget.value;
				string sheetName = "";
				int sheetNo = -1;
				Rectangle rect = new Rectangle(-1, -1, -1, -1);
				// pos must be above zero, so a link that starts with '!' goes down the
				// defined-name path.
				int pos = link.IndexOf("!");
				if (pos > 0) {
					sheetName = link.Substring(0, pos);
					++pos;
					link = link.Substring(pos, (link.Length - pos));
				} else {
					sheetNo = NameSheetNo(link, bookInfo, ref rect);
				}
				int sheetCount = bookInfo.xlsxBookData.GetSheetCount();
				int sheetIndex = 0;
				if (sheetNo >= 0) {
					sheetIndex = sheetNo;
				}
				for (; sheetIndex < sheetCount; ++sheetIndex) {
					try {
						sheetDef = bookInfo.xlsxBookData.SelectSheet(sheetIndex);
						if (sheetDef == null) {
							continue;
						}
						bookInfo.sheetNo = sheetIndex;
						bookInfo.xlsxSheetData = sheetDef;
						if (!String.IsNullOrEmpty(sheetName)) {
							string name = bookInfo.xlsxSheetData.GetSheetName();
							if (sheetName != name) {
								continue;
							}
							rect.X = -1;
							rect.Y = -1;
							rect.Width = -1;
							rect.Height = -1;
						}
						// cellMode is set to Cell before parsing and is not restored afterwards.
						if (rect.X == -1 && rect.Y == -1) {
							cellMode = CellMode.Cell;
							string dmy1 = null;
							string dmy2 = null;
							rect = CellToPosition(bookInfo.xlsxBookData, link, ref dmy1, ref dmy2);
						}
						CT_c cellDef = bookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(rect.X, rect.Y);
						if (cellDef == null) {
							continue;
						}
						// A value type matching no case leaves val null. The exception that
						// follows is caught, and the search moves on to the next sheet.
						object val = null;
						XlsxCellValue cellVal = new XlsxCellValue();
						cellDef.GetCellValue(ref cellVal);
						switch (cellVal.valueType) {
							case XlsxCellValueType.Long:
								val = cellVal.lVal;
								break;
							case XlsxCellValueType.Int64:
								val = cellVal.i64Val;
								break;
							case XlsxCellValueType.Double:
							case XlsxCellValueType.Error:
								val = cellVal.dblVal;
								break;
							case XlsxCellValueType.String:
								val = cellVal.s;
								break;
							case XlsxCellValueType.FormulaS:
								val = cellVal.strVal;
								break;
						}
						
						string str = val.ToString();
						Type myType = val.GetType();
						// Int32, Int64 and Double values are stored with the "vt:r8" type, and all
						// others with no type.
						switch (Type.GetTypeCode(myType)) {
							case TypeCode.Int32:
							case TypeCode.Int64:
							case TypeCode.Double:
								prop.SetData(str, "vt:r8");
								break;

							default:
								prop.SetData(str, null);
								break;
						}
						// Only the first sheet that yields a value is used for each property.
						break;
					} catch {
						continue;
					}
				}
			}
			// Returns false when the sheet that was current before the loop can no longer be
			// selected.
			sheetDef = bookInfo.xlsxBookData.SelectSheet(no);
			if (sheetDef == null) {
				return false;
			}
			bookInfo.sheetNo = no;
			bookInfo.xlsxSheetData = sheetDef;
			return true;
		}
		#endregion Bookctrl

		#region name
		private int NameSheetNo(string cellName)
		{
			Rectangle rc = new Rectangle(-1, -1, -1, -1);
			return NameSheetNo(cellName, xlsxBookInfo, ref rc);
		}
		/// <summary>
		/// Looks up cellName as a workbook-level defined name (localSheetId -1, without creating
		/// it) and parses its formula text. On success, rc gets the first area as start column,
		/// start row, end column and end row in X, Y, Width and Height. The return value is len
		/// minus one, which SetCustom uses as a sheet index, and -1 means not found.
		/// </summary>
		private int NameSheetNo(string cellName, XlsxBookInfo bookInfo, ref Rectangle rc)
		{
			if (!IsValid()) {
				return -1;
			}
			if (bookInfo.xlsxSheetData == null) {
				return -1;
			}
			DefinedNameKey definedNameKey = new DefinedNameKey();
			definedNameKey.name = cellName;
			definedNameKey.createMode = false;
			definedNameKey.localSheetId = -1;
			int definedNameIndex = bookInfo.xlsxBookData.SearchDefinedNameNo(definedNameKey);
			if (definedNameIndex >= 0) {
				CT_definedName definedNameDef = bookInfo.xlsxBookData.GetDefinedName(definedNameIndex);
				if (definedNameDef != null) {
					int len = 1;
					int r1 = -1;
					int c1 = -1;
					int r2 = -1;
					int c2 = -1;
					FormulaCtrl formulaCtrl = new FormulaCtrl();
					formulaCtrl.AnalysString(definedNameDef.nodeValue, null, bookInfo.xlsxBookData);
					int count = 0;
					int index = 0;
					bool res = formulaCtrl.GetAreaAddress(index, ref count, ref len, ref c1, ref r1, ref c2, ref r2);
					if (res && count > 0) {
						rc.X = c1;
						rc.Y = r1;
						rc.Width = c2;
						rc.Height = r2;
						return len - 1;
					}
				}
			}
			return -1;
		}
		#endregion name

		#region width
		private void SetDefaultWidth()
		{
			if (xlsxBookInfo == null) {
				return;
			}
			SetDefaultWidth(xlsxBookInfo);
		}
		/// <summary>
		/// The default font size is converted from points to pixels, halved and rounded to get the
		/// character width, and the column width is 2048 plus 2048 divided by that width. For 11
		/// points: 11*96/72 + 0.5 gives 15 pixels, 15/2 + 0.5 gives 8, and 2048 + 256 = 2304.
		/// charWidth is a divisor, so the font size must yield at least one pixel here. Results are
		/// stored on both the book and this instance.
		/// </summary>
		private void SetDefaultWidth(XlsxBookInfo bookInfo)
		{
			/* get default font point */
			double pnum = (bookInfo.defaultFontPoint * 96d / 72d) + 0.5;
			int pixelNum = (int)pnum;   // font point -> screen size(t) -> drawing(xlsx)
			pnum = (pixelNum / 2.0) + 0.5;
			int charWidth = (int)pnum;
			int defColWidth = 2048 + (2048 / charWidth);
			bookInfo.defaultColWidth = defColWidth;
			bookInfo.defaultCharWidth = charWidth;
			defaultColWidth = bookInfo.defaultColWidth;
			defaultCharWidth = bookInfo.defaultCharWidth;
		}
		/// <summary>
		/// Falls back from the current book (computing its value if zero) to the instance field,
		/// then to a fixed 15-pixel figure. The fixed figure gives a character width of 8 and
		/// returns 2304.
		/// </summary>
		private int GetDefaultColWidth()
		{
			if (xlsxBookInfo != null && xlsxBookInfo.xlsxBookData != null && xlsxBookInfo.xlsxSheetData != null) {
				if (xlsxBookInfo.defaultColWidth == 0) {
					SetDefaultWidth();
				}
				if (xlsxBookInfo.defaultColWidth > 0) {
					return xlsxBookInfo.defaultColWidth;
				}
			}
			if (defaultColWidth > 0) {
				return defaultColWidth;
			}
			int pixelNum = 15;
			double pnum = (pixelNum / 2.0) + 0.5;
			int charWidth = (int)pnum;
			return 2048 + (2048 / charWidth);
		}
		/// <summary>
		/// Uses the same fallback order as GetDefaultColWidth, with the fixed case giving 8.
		/// </summary>
		private int GetDefCharWidth()
		{
			if (xlsxBookInfo != null && xlsxBookInfo.xlsxBookData != null && xlsxBookInfo.xlsxSheetData != null) {
				if (xlsxBookInfo.defaultCharWidth == 0) {
					SetDefaultWidth();
				}
				if (xlsxBookInfo.defaultCharWidth > 0) {
					return xlsxBookInfo.defaultCharWidth;
				}
			}
			if (defaultCharWidth > 0) {
				return defaultCharWidth;
			}
			int pixelNum = 15;
			double pnum = (pixelNum / 2.0) + 0.5;
			return (int)pnum;
		}
		#endregion width

		#region header footer
		/// <summary>
		/// Writes a header or footer from three sections. A null section keeps the matching part of
		/// the current string at index 0, while an empty string drops that part. Each non-empty
		/// section gets its &amp;L, &amp;C or &amp;R code unless it already contains one. For
		/// example, left null, center "Page &amp;P" and right "" over "&amp;LTitle&amp;RDate" give
		/// "&amp;LTitle&amp;CPage &amp;P". If all sections are empty, nothing is written and
		/// errorNo is left as it was.
		/// </summary>
		private void SetHeaderFooter(string left, string center, string right, bool footerMode, HeaderFooterType hfType)
		{
			if (!IsValid()) {
				return;
			}
			if (xlsxBookInfo.xlsxSheetData == null) {
				SetError(ErrorNo.XLSXERR_CREATE_SHEET);
				return;
			}
			string l = (left == null ? "" : left);
			string c = (center == null ? "" : center);
			string r = (right == null ? "" : right);

			StringBuilder hfString = new StringBuilder();
			if (left == null || center == null || right == null) {
				string bkl, bkc, bkr;
				bkl = bkc = bkr = "";
				string work;
				if (!footerMode) {
					work = xlsxBookInfo.xlsxSheetData.GetHeaderString(0);
				} else {
					work = xlsxBookInfo.xlsxSheetData.GetFooterString(0);
				}
				SplitHeaderFooter((work != null ? work : ""), ref bkl, ref bkc, ref bkr);
				if (left == null) {
					l = bkl;
				}
				if (center == null) {
					c = bkc;
				}
				if (right == null) {
					r = bkr;
				}
			}

			if (l.Length != 0) {
				if (!l.Contains("&L")) {
					hfString.Append("&L");
				}
				hfString.Append(l);
			}
			if (c.Length != 0) {
				if (!c.Contains("&C")) {
					hfString.Append("&C");
				}
				hfString.Append(c);
			}
			if (r.Length != 0) {
				if (!r.Contains("&R")) {
					hfString.Append("&R");
				}
				hfString.Append(r);
			}
			if (hfString.Length == 0) {
				return;
			}
			ErrorNo ret = ErrorNo.XLSXERR_OK;
			if (!xlsxBookInfo.xlsxSheetData.SetHeaderFooter(hfString.ToString(), footerMode, (int)hfType)) {
				ret = ErrorNo.XLSXERR_CLOSE_WRITE_STREAM;
			}
			SetError(ret);
		}

		/// <summary>
		/// For the first &amp;L, &amp;C and &amp;R in the string, takes the text after the
		/// two-character code up to the next section code or the end. Outputs whose code is absent
		/// are left unchanged, and a string with no codes becomes the center. For example,
		/// "&amp;LA&amp;CB" gives left "A" and center "B". Other codes such as &amp;P stay inside a
		/// section.
		/// </summary>
		private void SplitHeaderFooter(string sourceString, ref string left, ref string center, ref string right)
		{
			int i = 0;
			string src = "";
			bool split = false;
			int pos = sourceString.IndexOf("&L");
			if (pos >= 0) {
				split = true;
				src = sourceString.Substring(pos);
				char[] cs1 = new char[src.Length];
				// Starting at 2 skips the code itself. The i + 1 guard lets a trailing '&' be
				// copied as text.
				for (i = 2; i < src.Length; ++i) {
					if (src[i] == '&' && i + 1 < src.Length && (src[i + 1] == 'L' || src[i + 1] == 'C' || src[i + 1] == 'R')) {
						break;
					}
					cs1[i - 2] = src[i];
				}
				left = new string(cs1, 0, i - 2);
			}
			pos = sourceString.IndexOf("&C");
			if (pos >= 0) {
				split = true;
				src = sourceString.Substring(pos);
				char[] cs1 = new char[src.Length];
				for (i = 2; i < src.Length; ++i) {
					if (src[i] == '&' && i + 1 < src.Length && (src[i + 1] == 'L' || src[i + 1] == 'C' || src[i + 1] == 'R')) {
						break;
					}
					cs1[i - 2] = src[i];
				}
				center = new string(cs1, 0, i - 2);
			}
			pos = sourceString.IndexOf("&R");
			if (pos >= 0) {
				split = true;
				src = sourceString.Substring(pos);
				char[] cs1 = new char[src.Length];
				for (i = 2; i < src.Length; ++i) {
					if (src[i] == '&' && i + 1 < src.Length && (src[i + 1] == 'L' || src[i + 1] == 'C' || src[i + 1] == 'R')) {
						break;
					}
					cs1[i - 2] = src[i];
				}
				right = new string(cs1, 0, i - 2);
			}
			if (!split && sourceString.Length != 0) {
				center = sourceString;
			}
		}
		#endregion
	}
}

/*
 * Holds the state for one workbook as plain internal fields with no behavior: zip, book and sheet
 * data objects, open mode, sheet number, file names, default font and widths, an output stream,
 * and two calculation flags.
 */
using System.IO;
using JalvoRia.ExcelCreator;
using JalvoRia.Ole;
using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator.Xlsx
{
	class XlsxBookInfo
	{
		internal XlsxZip			xlsxZip				= null;
		internal XlsxBookData		xlsxBookData		= null;
		internal XlsxSheetData		xlsxSheetData		= null;
		internal OpenMode			openMode;
		internal int				sheetNo;
		internal string				fileName;
		internal string				embedName;
		internal string				defaultFontName;
		internal double				defaultFontPoint	= 0;
		internal int				defaultColWidth;
		internal int				defaultCharWidth;
		internal Stream				outStream			= null;
		internal bool				initFormulaAnswer	= false;
		internal bool				fullCalcOnLoad		= false;
	}
}

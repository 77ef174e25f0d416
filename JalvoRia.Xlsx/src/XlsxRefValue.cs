/*
 * Fields only, with no methods; one instance carries every part of a single parsed reference for
 * the caller to read.
 */
namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 参照文字列（Sheet1!A1:B2）の解析結果（XlsxBookData.GetRefValue）
	/// </summary>
	internal class XlsxRefValue
	{
		internal int sheetNo;					// シート番号（なければ -1）
		internal bool isInvalidSheetName;
		internal int sx;
		internal int sy;
		internal int ex;
		internal int ey;
		internal int sflg;						// 相対フラグ（XlsxShared.A1toXY）
		internal int eflg;
	}
}

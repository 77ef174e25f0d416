/*
 * Names the single part of a cell's format that gets replaced when that cell's format is changed.
 */
namespace JalvoRia.Xlsx
{
	/// <summary>
	/// セルの書式(xf)を変更する時に、どの要素を入れ替えるか
	/// </summary>
	internal enum ChangeXfnoMode
	{
		ChangeBorder,
		ChangeFont,
		ChangeFill,
		ChangeNumFmt,
		ChangeCellStyle,
		ChangeAlignment,
		ChangeProtection,
	}
}

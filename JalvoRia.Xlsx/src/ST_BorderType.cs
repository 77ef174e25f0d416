/*
 * Each border position takes its value from the matching BorderKey index constant, so a member
 * cast to int indexes BorderKey.pos directly.
 */
namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 罫線の位置（BorderKey.pos の添字）
	/// </summary>
	internal enum ST_BorderType
	{
		BOT_left = BorderKey.DEF_BorderIndex_left,
		BOT_right = BorderKey.DEF_BorderIndex_right,
		BOT_top = BorderKey.DEF_BorderIndex_top,
		BOT_bottom = BorderKey.DEF_BorderIndex_bottom,
		BOT_diagonal = BorderKey.DEF_BorderIndex_diagonal,
		BOT_vertical = BorderKey.DEF_BorderIndex_vertical,
		BOT_horizontal = BorderKey.DEF_BorderIndex_horizontal,
	}
}

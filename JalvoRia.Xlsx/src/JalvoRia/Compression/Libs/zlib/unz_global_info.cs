/*
 * Holds a zip archive's entry count and the length of its comment.
 */
namespace JalvoRia.Compression.Libs.zlib
{
	// zipファイル全体の情報
	internal class unz_global_info
	{
		internal uint		number_entry;		// ファイル数
		internal uint		size_comment;		// zipファイルのコメントの長さ
	}
}

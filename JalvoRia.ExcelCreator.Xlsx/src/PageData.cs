namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 印刷するページ（シート番号とシート内のページ番号）
	/// </summary>
	public class PageData
	{
		/// <summary>シート番号</summary>
		public int sheetNo;
		/// <summary>シート内のページ番号（0 から）</summary>
		public int pageNo;
	}
}

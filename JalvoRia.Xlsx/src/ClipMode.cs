namespace JalvoRia.Xlsx
{
	/// <summary>
	/// XlsxClipData に保持しているコピーの種類（0 はコピーなし）
	/// </summary>
	internal enum ClipMode
	{
		Block = 1,	// セル範囲
		Row,		// 行
		Column,		// 列
	}
}

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// XlsxCore.GetReadBin が返すデータ型（2, 3 は数値：FormatCellData, GetDataType と同じ）
	/// </summary>
	internal static class XlsxDataType
	{
		internal const int XLS_TYPE_BLANK = 0;
		internal const int XLS_TYPE_STRING = 1;
		internal const int XLS_TYPE_DOUBLE = 2;
		internal const int XLS_TYPE_INTEGER = 3;
	}
}

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// PDF に変換するブックのファイル形式
    /// </summary>
    public enum ExcelFileType
    {
        Excel97 = 0,                    // Excel 97-2003 ブック（.xls）
        XLS = Excel97,                  // 同上（図形の種類は xls の番号）
        Excel2007 = 1,                  // Excel 2007 以降のブック（.xlsx）
    }
}

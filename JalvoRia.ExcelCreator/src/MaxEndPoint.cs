namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// MaxData／MaxArea で取得する最終位置（0 は最終セルの列位置）
    /// </summary>
    public enum MaxEndPoint
    {
        All = 1,                        // 全行の最大の列位置
    }
}

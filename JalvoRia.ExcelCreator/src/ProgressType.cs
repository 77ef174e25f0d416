namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 進行状況イベントの段階
    /// </summary>
    public enum ProgressType
    {
        FinializingDocument = 0,        // PDF のページを書き出している
    }
}

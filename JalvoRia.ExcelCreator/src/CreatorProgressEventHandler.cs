namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 進行状況イベント（PDFCreator.Progress）のハンドラ
    /// </summary>
    public delegate void CreatorProgressEventHandler(object sender, CreatorProgressEventArgs e);
}

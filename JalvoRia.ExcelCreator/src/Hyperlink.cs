namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// ハイパーリンク情報
    /// </summary>
    public class Hyperlink
    {
        /// <summary>
        /// リンクのあるセル範囲
        /// </summary>
        public CellPosition cellPosition;
        /// <summary>
        /// リンク先
        /// </summary>
        public string hyperlink;
    }
}

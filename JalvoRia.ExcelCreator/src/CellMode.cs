namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 対象セルの指定方法
    /// </summary>
    public enum CellMode
    {
        Cell = 0,                       // セル位置の文字列（Cell）
        Pos,                            // 座標（Pos）
    }
}

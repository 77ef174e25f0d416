namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 横位置（20 以上は ST_HorizontalAlignment の番号 + 19、20 未満は左詰めのインデント）
    /// </summary>
    public enum HorizontalAlignment
    {
        Left = 21,
        Center = 22,
        Right = 23
    }

    /// <summary>
    /// 縦位置（ST_VerticalAlignment の番号）
    /// </summary>
    public enum VerticalAlignment
    {
        Middle = 2
    }
}

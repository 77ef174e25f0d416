namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// Box で引く罫線の形（0 は範囲の外枠）
    /// </summary>
    public enum BoxType
    {
        LTCBOX = 1,                     // 格子（範囲内の各セルの四辺）
        OVERLINE,                       // 範囲内の各セルの上線
        UNDERLINE,                      // 範囲内の各セルの下線
        LEFTLINE,                       // 範囲内の各セルの左線
        RIGHTLINE,                      // 範囲内の各セルの右線
    }
}

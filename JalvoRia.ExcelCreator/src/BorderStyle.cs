namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 罫線の種類（ビット24以上に線種番号。線種番号+1 が ST_BorderStyle の番号）
    /// </summary>
    public enum BorderStyle
    {
        None = 0 << 24,                 // なし（none）
        Thin = 1 << 24,                 // 細線（thin）
        Medium = 2 << 24,               // 中太線（medium）
        Dashed = 3 << 24,               // 破線（dashed）
        Dotted = 4 << 24,               // 点線（dotted）
        Thick = 5 << 24,                // 太線（thick）
        Double = 6 << 24,               // 二重線（double）
        Hair = 7 << 24,                 // 極細線（hair）
        MediumDashed = 8 << 24,         // 中太破線（mediumDashed）
        DashDot = 9 << 24,              // 一点鎖線（dashDot）
        MediumDashDot = 10 << 24,       // 中太一点鎖線（mediumDashDot）
        DashDotDot = 11 << 24,          // 二点鎖線（dashDotDot）
        MediumDashDotDot = 12 << 24,    // 中太二点鎖線（mediumDashDotDot）
        SlantDashDot = 13 << 24,        // 斜め一点鎖線（slantDashDot）
    }
}

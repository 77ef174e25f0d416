namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 文字の方向（これ以外の値 -90～90 は回転角度）
    /// </summary>
    public enum Orientation
    {
        渦巻文字 = 100,                 // 横書き（textRotation 0）
        縦書き,                         // 縦書き（textRotation 255）
        縦書き左90度,                   // 左に90度回転（textRotation 90）
        縦書き右90度,                   // 右に90度回転（textRotation 180）
    }
}

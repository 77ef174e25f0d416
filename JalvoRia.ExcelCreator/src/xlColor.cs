namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// パレット番号で指定する色（XlsxCore が 0x70000000 を付けてインデックス色として渡す。0 は自動）
    /// </summary>
    public enum xlColor
    {
        Black = 8,                      // 黒（既定パレット 8: 000000）
    }
}

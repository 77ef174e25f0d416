namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 暗号化した PDF で許可する操作（値は PDF の /P のビット）
    /// </summary>
    [System.Flags]
    public enum PDFPermit
    {
        None = 0,                       // すべて禁止
        Print = 4,                      // 印刷（ビット 3）
        Modify = 8,                     // 内容の変更（ビット 4）
        Copy = 16,                      // 文字・画像のコピー（ビット 5）
        Annotation = 32,                // 注釈・フォームの入力（ビット 6）
    }
}

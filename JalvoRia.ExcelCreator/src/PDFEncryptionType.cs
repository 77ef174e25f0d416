namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// PDF の暗号化の強さ（RC4 の鍵長）
    /// </summary>
    public enum PDFEncryptionType
    {
        NO40bit = 0,                    // 40 ビット（PDF 1.1 以降）
        NO128bit = 1,                   // 128 ビット（PDF 1.4 以降）
    }
}

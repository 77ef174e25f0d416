/*
 * Chooses one of three header and footer slots; unlike HeaderFooterMode, these are plain values 0
 * to 2, not flags.
 */
namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 設定するヘッダー／フッターの種類
    /// </summary>
    public enum HeaderFooterType
    {
        Odd = 0,                        // 奇数ページ（通常）（oddHeader／oddFooter）
        Even,                           // 偶数ページ（evenHeader／evenFooter）
        First,                          // 先頭ページ（firstHeader／firstFooter）
    }
}

/*
 * Flags for registering headers and footers: OddEven and First are separate bits, so combining
 * both gives 3.
 */
using System;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// ヘッダー／フッターの登録方法
    /// </summary>
    [Flags]
    public enum HeaderFooterMode
    {
        Normal = 0,                     // 全ページ共通
        OddEven = 1,                    // 奇数／偶数ページ別指定（differentOddEven）
        First = 2,                      // 先頭ページ別指定（differentFirst）
    }
}

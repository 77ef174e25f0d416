/*
 * Numbers the five Japanese eras from the newest, with Reiwa at 0, back to Meiji at 4.
 */
namespace JalvoRia.ExcelCreator
{
    internal partial class FormatDateTime
    {
        /// <summary>
        /// 和暦（Nengo テーブルの添字）
        /// </summary>
        internal enum Wareki
        {
            Reiwa = 0,
            Heisei = 1,
            Showa = 2,
            Taisho = 3,
            Meiji = 4
        }
    }
}

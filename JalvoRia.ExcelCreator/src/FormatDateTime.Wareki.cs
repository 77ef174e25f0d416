namespace JalvoRia.ExcelCreator
{
    internal partial class FormatDateTime
    {
        /// <summary>
        /// 和暦（Nengo テーブルの添字）
        /// </summary>
        internal enum Wareki
        {
            Heisei = 0,
            Showa = 1,
            Taisho = 2,
            Meiji = 3
        }
    }
}

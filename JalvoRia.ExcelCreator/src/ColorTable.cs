namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 背景色／文字色テーブル
    /// </summary>
    internal struct ColorTable
    {
        /// <summary>
        /// 色名
        /// </summary>
        internal string colorName;
        /// <summary>
        /// COLORREF値
        /// </summary>
        internal short color;

        public ColorTable(string s, short c)
        {
            colorName = s;
            color = c;
        }
    }
}

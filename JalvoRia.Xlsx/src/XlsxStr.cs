namespace JalvoRia.Xlsx
{
    /// <summary>
    /// One string-table key: the text s, its position orgTblNo (uint.MaxValue for lookup probes),
    /// and r set to 1 for rich-text items with no plain text.
    /// </summary>
    internal class XlsxStr
    {
        internal string s;
        internal uint orgTblNo;
        internal byte r;
    }
}

/*
 * Orders XlsxStr by orgTblNo using unsigned subtraction cast to int. Example: 3 minus 5 wraps to
 * 4294967294, which casts to -2.
 */
namespace JalvoRia.Xlsx
{
    using System.Collections.Generic;

    internal class XlsxStrComparer2 : IComparer<XlsxStr>
    {
        public int Compare(XlsxStr item1, XlsxStr item2)
        {
            return (int) (item1.orgTblNo - item2.orgTblNo);
        }
    }
}

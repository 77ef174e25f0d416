/*
 * Orders XlsxStr keys. Entries with r equal to 1 come before the rest, then ordinal text decides,
 * then orgTblNo, a step skipped when either side holds uint.MaxValue so that a lookup probe equals
 * any same-text entry.
 */
namespace JalvoRia.Xlsx
{
    using System;
    using System.Collections.Generic;

    internal class XlsxStrComparer : IComparer<XlsxStr>
    {
        public int Compare(XlsxStr item1, XlsxStr item2)
        {
            if ((item2.r == 1) != (item1.r == 1))
            {
                // A positive result puts item1 after item2, so an item with r set to 1 sorts
                // first.
                return (item2.r == 1) ? 1 : -1;
            }
            int result = string.Compare(item1.s, item2.s, StringComparison.Ordinal);
            if (result != 0)
            {
                return result;
            }
            if ((item1.orgTblNo != uint.MaxValue) && (item2.orgTblNo != uint.MaxValue))
            {
                return (int) (item1.orgTblNo - item2.orgTblNo);
            }
            return result;
        }
    }
}

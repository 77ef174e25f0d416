/*
 * Compares two positions in a CT_si list for List<int>.BinarySearch; a position at or past the
 * list end stands for the search text. Strings are ordered by length first and then by
 * culture-sensitive CompareTo. Example: "zz" sorts before "abc", and "a" before "b".
 */
namespace JalvoRia.Xlsx
{
    using System;
    using System.Collections.Generic;

    internal class CT_si_Comparer : IComparer<int>
    {
        private List<XlsxBase> si;
        private string text;

        internal CT_si_Comparer(List<XlsxBase> items, string s)
        {
            this.si = items;
            this.text = s;
        }

        public int Compare(int x, int y)
        {
            int count = this.si.Count;
            string str = this.text;
            string str2 = this.text;
            // Both sides start as the search text and are replaced only by positions inside the
            // list.
            if (x < count)
            {
                CT_si sicti = (CT_si) this.si[x];
                str = (sicti.t.nodeValue != null) ? sicti.t.nodeValue : string.Empty;
            }
            if (y < count)
            {
                CT_si sictj = (CT_si) this.si[y];
                str2 = (sictj.t.nodeValue != null) ? sictj.t.nodeValue : string.Empty;
            }
            int length = str.Length;
            int length2 = str2.Length;
            if (length != length2)
            {
                return (length - length2);
            }
            return str.CompareTo(str2);
        }
    }
}

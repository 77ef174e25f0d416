/*
 * Keeps a lookup of shared-string entries keyed by XlsxStr and numbers each new distinct entry
 * with the next sequential number. sortedDictionary maps entry to number and sortedIndexDictionary
 * maps number back to entry; both gain an entry together on every addition. SearchNo returns an
 * existing number or adds the string, and SetMainNodeList copies every key into mainNodeList
 * ordered by number. CT_sst.SearchStringNo uses this lookup only when isValid is set.
 */
namespace JalvoRia.Xlsx
{
    using System;
    using System.Collections.Generic;

    internal class CS_sst : SortArray<XlsxStr>
    {
        internal bool isValid;
        internal List<XlsxStr> mainNodeList = new List<XlsxStr>(0x4000);
        /// <summary>
        /// Ordered by XlsxStrComparer: entries with r set to 1 first, then ordinal text, then
        /// orgTblNo when both sides carry a real number.
        /// </summary>
        internal SortedDictionary<XlsxStr, int> sortedDictionary = new SortedDictionary<XlsxStr, int>(new XlsxStrComparer());
        internal SortedDictionary<int, XlsxStr> sortedIndexDictionary = new SortedDictionary<int, XlsxStr>();

        public CS_sst()
        {
        }

        /// <summary>
        /// Clears and drops the three collections once, only on an explicit dispose; the base class
        /// still runs every time.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed && disposing)
            {
                this.sortedDictionary.Clear();
                this.sortedDictionary = null;
                this.sortedIndexDictionary.Clear();
                this.sortedIndexDictionary = null;
                this.mainNodeList.Clear();
                this.mainNodeList = null;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// A new entry's number is the current dictionary count, so with 5 entries stored an unseen
        /// string gets 5.
        /// </summary>
        internal int SearchNo(XlsxStr s)
        {
            if (s == null)
            {
                return -1;
            }
            if (this.sortedDictionary.ContainsKey(s))
            {
                return this.sortedDictionary[s];
            }
            int count = this.sortedDictionary.Count;
            // orgTblNo is replaced before Add because a key still holding uint.MaxValue would
            // compare equal to every stored entry with the same text.
            s.orgTblNo = (uint) count;
            this.sortedDictionary.Add(s, count);
            this.sortedIndexDictionary.Add(count, s);
            return count;
        }

        internal void SetMainNodeList()
        {
            foreach (KeyValuePair<XlsxStr, int> pair in this.sortedDictionary)
            {
                XlsxStr item = pair.Key;
                this.mainNodeList.Add(item);
            }
            // The sort puts each key at the list position of its number.
            this.mainNodeList.Sort(new XlsxStrComparer2());
        }
    }
}

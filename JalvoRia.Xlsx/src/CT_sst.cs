/*
 * Holds the workbook's shared string table. Reading takes the count and uniqueCount attributes and
 * the si children, and records how many repeated uses the file declared beyond its unique strings.
 * Saving, which happens only after a change, rewrites both attributes from the current number of
 * unique entries and fills the CS_sst list first. SearchStringNo returns a string's number and
 * adds the string when it is absent. It uses the CS_sst dictionary when sst.isValid is set, and
 * otherwise a position list kept in CT_si_Comparer order.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System;
    using System.Collections.Generic;
    using System.Xml;

    internal class CT_sst : XlsxBase
    {
        internal XlsxBaseAttr count;
        internal CS_sst sst = new CS_sst();
        /// <summary>
        /// Positions kept in CT_si_Comparer order, length first and then text. BinarySearch inserts
        /// into it on every miss.
        /// </summary>
        internal List<int> sortedIndex = new List<int>();
        /// <summary>
        /// count minus uniqueCount at load, never below 0. Example: count="10" and uniqueCount="4"
        /// give 6. A save with 5 unique entries then writes uniqueCount "5" and count "11".
        /// </summary>
        internal int uniqueCount_difference;
        internal XlsxBaseAttr uniqueCount;

        public CT_sst()
        {
        }

        public CT_sst(XmlReader reader, XlsxBase parent)
        {
            base.mainNodeList.Capacity = 0x400;
            this.SetParent(parent, null);
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed && disposing)
            {
                this.sst.Dispose();
                this.sst = null;
            }
            base.Dispose(disposing);
        }

        internal override bool GetElementData(XmlReader reader)
        {
            base.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int attributeCount = reader.AttributeCount;
                for (int i = 0; i < attributeCount; i++)
                {
                    reader.MoveToAttribute(i);
                    string name = reader.Name;
                    if (name != null)
                    {
                        if (!(name == "count"))
                        {
                            if (name == "uniqueCount")
                            {
                                base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.uniqueCount, reader);
                                continue;
                            }
                        }
                        else
                        {
                            base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.count, reader);
                            continue;
                        }
                    }
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                reader.MoveToElement();
            }
            if (reader.IsEmptyElement)
            {
                return true;
            }
            // Unlike the other readers, this loop has no EndElement break; it reads to the end of
            // the stream and then closes the reader, so the reader must serve this part alone.
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.Element)
                {
                    string name2 = reader.Name;
                    if ((name2 != null) && (name2 == "si"))
                    {
                        base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_si>(reader);
                    }
                    else
                    {
                        base.AppendDefaultNodeList(reader, null, -1, false);
                    }
                }
            }
            // A missing or unparsable attribute counts as 0.
            int totalCount = 0;
            if (XlsxBaseAttr.IsValid(this.count))
            {
                int.TryParse(this.count.value, out totalCount);
            }
            int uniqueTotal = 0;
            if (XlsxBaseAttr.IsValid(this.uniqueCount))
            {
                int.TryParse(this.uniqueCount.value, out uniqueTotal);
            }
            this.uniqueCount_difference = totalCount - uniqueTotal;
            if (this.uniqueCount_difference < 0)
            {
                this.uniqueCount_difference = 0;
            }
            reader.Close();
            return true;
        }

        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            // An unmodified table is not rewritten, and the call still reports success.
            if (!base.modify)
            {
                return true;
            }
            // Takes the larger of the two because the dictionary path adds entries through
            // SearchNo without adding si nodes.
            int uniqueValue = Math.Max(base.GetMainChildCount(), this.sst.sortedDictionary.Count);
            if (!XlsxBaseAttr.IsValid(this.uniqueCount))
            {
                this.uniqueCount = new XlsxBaseAttr();
            }
            this.uniqueCount.value = uniqueValue.ToString();
            if (!XlsxBaseAttr.IsValid(this.count))
            {
                this.count = new XlsxBaseAttr();
            }
            this.count.value = (uniqueValue + this.uniqueCount_difference).ToString();
            this.sst.SetMainNodeList();
            return base.SetDefaultElementData(entry, xml, namespaceURI);
        }

        /// <summary>
        /// Dictionary path: when the dictionary holds fewer entries than there are si children,
        /// every si is first loaded as an XlsxStr keyed with its position. The text comes from
        /// vValue for a collapsed item, from t otherwise, and is empty when there is neither.
        /// </summary>
        internal int SearchStringNo(string s)
        {
            int count = base.GetMainChildCount();
            if (this.sst.isValid)
            {
                XlsxStr item = null;
                if (this.sst.sortedDictionary.Count < count)
                {
                    for (int i = 0; i < count; i++)
                    {
                        CT_si node = (CT_si) base.mainNodeList[i];
                        item = new XlsxStr();
                        if (node != null)
                        {
                            if (node.vMode > 0)
                            {
                                item.s = node.vValue;
                                item.orgTblNo = (uint) i;
                            }
                            else if ((node.t != null) && (node.t.nodeValue != null))
                            {
                                item.s = node.t.nodeValue;
                                item.orgTblNo = (uint) i;
                            }
                            else
                            {
                                item.s = string.Empty;
                                item.orgTblNo = (uint) i;
                            }
                        }
                        // An item with no text whose deleteTable holds an r node gets r set to 1,
                        // which keeps it apart from plain empty strings under XlsxStrComparer.
                        if ((node != null) && string.IsNullOrEmpty(item.s) && (node.deleteTable != null))
                        {
                            int deleteCount = node.deleteTable.deleteList.Count;
                            if (deleteCount > 0)
                            {
                                for (int j = 0; j < deleteCount; j++)
                                {
                                    XlsxBase deletedNode = node.deleteTable.deleteList[j];
                                    if (string.Compare(deletedNode.nodeName, "r", false) == 0)
                                    {
                                        item.r = 1;
                                        break;
                                    }
                                }
                            }
                        }
                        if (!this.sst.sortedDictionary.ContainsKey(item))
                        {
                            this.sst.sortedDictionary.Add(item, i);
                            this.sst.sortedIndexDictionary.Add(i, item);
                        }
                    }
                }
                item = new XlsxStr();
                item.s = s;
                // uint.MaxValue makes XlsxStrComparer skip the position tie-break, so the probe
                // matches a stored entry by text and r flag alone.
                item.orgTblNo = uint.MaxValue;
                return this.sst.SearchNo(item);
            }
            // List path: a probe si carrying only the text is searched. A match returns the
            // orgTblNo stored when that string was added here.
            CT_si newSi = new CT_si();
            newSi.t = new CT_t();
            newSi.t.nodeValue = s;
            int index = this.BinarySearch(newSi);
            if (index >= 0)
            {
                CT_si foundSi = (CT_si) base.mainNodeList[index];
                return foundSi.orgTblNo;
            }
            // On a miss, the new si gets an appended t and phoneticPr before its text is set.
            newSi.SetParent(this, "si");
            newSi.t = newSi.CreateValue(true);
            newSi.phoneticPr = newSi.CreatePhoneticPr();
            newSi.t.nodeValue = s;
            int length = newSi.t.nodeValue.Length;
            // A string whose first or last character lies between 1 and 32 gets
            // xml:space="preserve" so the whitespace survives. Example: " a" qualifies. The empty
            // string is skipped because length becomes -1.
            if (--length >= 0)
            {
                if (((s[0] > '\0') && (s[0] <= ' ')) || ((s[length] > '\0') && (s[length] <= ' ')))
                {
                    newSi.t.LearnAttribute("xml:space", "preserve", null, false, -1);
                }
            }
            newSi.phoneticPr.fontId.value = "2";
            // The new item's number is the child count before it is added, and that number is
            // returned.
            newSi.orgTblNo = count;
            this.AddChild(newSi, -1, null);
            return count;
        }

        /// <summary>
        /// An item without text sorts after one with text, and if both lack text the first is still
        /// reported as greater. Items with text compare with culture-sensitive string.Compare.
        /// </summary>
        internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
        {
            CT_si sicti = (CT_si) item1;
            CT_si sictj = (CT_si) item2;
            if ((sicti.t == null) || (sicti.t.nodeValue == null))
            {
                return 1;
            }
            if ((sictj.t == null) || (sictj.t.nodeValue == null))
            {
                return -1;
            }
            return string.Compare(sicti.t.nodeValue, sictj.t.nodeValue);
        }

        private int BinarySearch(CT_si si)
        {
            int count = this.sortedIndex.Count;
            // The probe is the integer sortedIndex.Count; CT_si_Comparer reads it as the search
            // text whenever it is not below the child list's length.
            int index = this.sortedIndex.BinarySearch(count, new CT_si_Comparer(base.mainNodeList, si.t.nodeValue));
            if (index >= 0)
            {
                return this.sortedIndex[index];
            }
            // On a miss the complement gives the insertion slot. Example: a result of ~1 inserts
            // the probe integer at index 1, which keeps the list ordered.
            index = ~index;
            this.sortedIndex.Insert(index, count);
            return -1;
        }
    }
}

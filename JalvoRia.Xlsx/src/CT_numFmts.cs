/*
 * Holds the numFmts list and maps a NumFmtKey to an index in it, by id, by exact format text, or
 * by appending a new numFmt. searchTable keeps the same entries sorted by numFmtId for
 * BinarySearch. maxnumFmtId tracks the largest id seen, so a new custom format gets the next free
 * id. SetElementData sets count when the node is modified.
 */
using System.Xml;
using System.Collections.Generic;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 表示数字格式规则的连续序列。
	/// </summary>
	internal class CT_numFmts : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr count;

		/// <summary>
		/// Largest internalNumFmtId seen; it stays -1 until the first table rebuild.
		/// </summary>
		internal int maxnumFmtId = -1;
		internal List<XlsxBase> searchTable = new List<XlsxBase>();

		public CT_numFmts()
		{
		}

		public CT_numFmts(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposed == false)
			{
				if (disposing == true)
				{
					searchTable.Clear();
					searchTable = null;
				}
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes == true)
			{
				int count = reader.AttributeCount;
				for (int loop = 0; loop < count; loop++)
				{
					reader.MoveToAttribute(loop);
					switch (reader.Name)
					{

						// c_AttributeMaker
						case "count":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.count, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement == true)
			{ return true;}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{ break;}

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						// c_ChildNode_ListMaker

						case "numFmt":	// e_CT_numFmt
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_numFmt>(reader);
							break;

						// c_ChildNode_AnyMaker
						default:
							this.AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}

			return true;
		}

		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{
			if (modify == true)
			{
				if (count == null)
				{ count = new XlsxBaseAttr(); }
				count.value = GetMainChildCount().ToString();
			}

			return SetDefaultElementData(xml, namespaceURI);
		}

        /// <summary>
        /// Lookup order: a null key gives -1; an id above 0 is tried first by binary search; an id
        /// below 58 that is not found gives -1 without looking at the text; otherwise the format
        /// text is matched exactly against every entry. If nothing matches, a new entry is created
        /// and its index, equal to the old count, is returned.
        /// </summary>
        internal int SearchNumFmtNo(NumFmtKey numFmtKey)
        {
            int count = GetMainChildCount();
            if (count != searchTable.Count)
            {
                for (int loop = 0; loop < count; loop++)
                {
                    CT_numFmt numFmt = (CT_numFmt)mainNodeList[loop];
                    numFmt.orgTblNo = loop;
                    this.SortedAddChild(numFmt, searchTable);
                    // maxnumFmtId is updated only during a rebuild, so it covers the entries
                    // present at that time.
                    if (this.maxnumFmtId < numFmt.internalNumFmtId)
                    { maxnumFmtId = numFmt.internalNumFmtId;}
                }
            }
 
            if (numFmtKey == null)
            {return -1;}

            if (numFmtKey.numFmtId > 0)
            {
                CT_numFmt search = new CT_numFmt();
                search.numFmtKey = numFmtKey;
                int loc = this.BinarySearch(search, SearchMode.FindOnly, searchTable);
                if (loc >= 0)
                {
                    CT_numFmt find = (CT_numFmt)searchTable[loc];
                    return find.orgTblNo;
                }
                if (numFmtKey.numFmtId < 58)
                { return -1;}
            }

            if (numFmtKey.formatCode == null)
            {return -1;}
            // An empty formatCode gives -1 rather than a new entry.
            int len = numFmtKey.formatCode.Length;
            if (len <= 0)
            {return -1;}
            for (int loop = 0; loop < count; loop++)
            {
                CT_numFmt numFmt = (CT_numFmt)mainNodeList[loop];
                if (numFmt.formatCode.value != null)
                {
                    // string.Compare without options is a culture-aware, case-sensitive
                    // comparison; the index returned here is the position in mainNodeList.
                    if (string.Compare(numFmt.formatCode.value, numFmtKey.formatCode) == 0)
                    { return loop;}
                }
            }

            CT_numFmt ct_numFmt = new CT_numFmt();
            ct_numFmt.numFmtId	= new XlsxBaseAttr();
            ct_numFmt.formatCode	= new XlsxBaseAttr();

            ct_numFmt.SetParent(this, "numFmt");
            ct_numFmt.internalNumFmtId = -1;
            // A format text equal to one of the builtin entries 1 to 58 takes that builtin id
            // instead of a new one.
            for (int loop = 1; loop <= 58; loop++)
            {
                if (CT_numFmt.BuiltinNumFmt[loop] != null)
                {
                    if (string.Compare(CT_numFmt.BuiltinNumFmt[loop], numFmtKey.formatCode) == 0)
                    {
                        ct_numFmt.internalNumFmtId = loop;
                        break;
                    }
                }
            }

            if (ct_numFmt.internalNumFmtId < 0)
            {
                // New custom ids start at 176 and then count up: with maxnumFmtId at -1 the first
                // gets 176, and with 180 already used the next gets 181.
                if (maxnumFmtId < 176)
                { maxnumFmtId = 176;}
                else
                { maxnumFmtId++;}
                ct_numFmt.internalNumFmtId = maxnumFmtId;
            }

            ct_numFmt.numFmtId.value = ct_numFmt.internalNumFmtId.ToString();
            ct_numFmt.formatCode.value = numFmtKey.formatCode;
            ct_numFmt.orgTblNo = count;
            ct_numFmt.LearnAttribute("numFmtId", null, ct_numFmt.numFmtId, false, -1);
            ct_numFmt.LearnAttribute("formatCode", null, ct_numFmt.formatCode, false, -1);

            // The key is filled from the new node so that searchTable sorts it by its assigned id.
            ct_numFmt.numFmtKey.numFmtId	= ct_numFmt.internalNumFmtId;
            ct_numFmt.numFmtKey.formatCode	= ct_numFmt.formatCode.value;

            this.SetModify();
            this.AddChild(ct_numFmt);
            this.SortedAddChild(ct_numFmt, searchTable);

            return count;
        }

        internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
        {
            CT_numFmt a1 = (CT_numFmt)item1;
            CT_numFmt a2 = (CT_numFmt)item2;

            // Subtracting the ids gives ascending order by numFmtId; 164 against 170 returns -6.
            return (a1.numFmtKey.numFmtId - a2.numFmtKey.numFmtId);
        }
    }

}

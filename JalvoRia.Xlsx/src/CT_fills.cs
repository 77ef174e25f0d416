/*
 * Holds the stylesheet's fills list and turns a FillKey into a fill index, creating and appending
 * a new fill when none matches. searchTable is a second list of the same fill objects, kept in
 * ChildCompare order for BinarySearch, while mainNodeList keeps file order. orgTblNo on each fill
 * links a searchTable entry back to its file position. SetElementData sets count from the child
 * count when the node is modified.
 */
using System.Xml;
using System.Collections.Generic;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 表单样式中可用填充的集合。
	/// </summary>
	internal class CT_fills : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr count;

		internal List<XlsxBase> searchTable = new List<XlsxBase>();

		public CT_fills()
		{
		}

		public CT_fills(XmlReader reader, XlsxBase parent)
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

						case "fill":	// e_CT_fill
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_fill>(reader);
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
        /// Returns the file-order index of the fill that matches fillKey, or -1 for a null key.
        /// With three fills and no match, a new fill built from the key gets orgTblNo 3, is
        /// appended, and 3 is returned.
        /// </summary>
        internal int SearchFillNo(FillKey fillKey)
        {
            int count = GetMainChildCount();
            // searchTable is filled lazily: when its size differs from the child count, each child
            // gets its index in orgTblNo and is inserted through SortedAddChild.
            if (count != searchTable.Count)
            {
                for (int loop = 0; loop < count; loop++)
                {
                    CT_fill findFill = (CT_fill)mainNodeList[loop];
                    findFill.orgTblNo = loop;
                    this.SortedAddChild(findFill, searchTable);
                }
            }

            if (fillKey == null)
            {return -1;}

            // A throwaway fill carries the key into BinarySearch, which compares through
            // ChildCompare.
            CT_fill search = new CT_fill();
            search.fillKey = fillKey;
            int comp = this.BinarySearch(search, SearchMode.FindOnly, searchTable);
            if (comp >= 0)
            {
                CT_fill find = (CT_fill)searchTable[comp];
                return find.orgTblNo;
            }

            CT_fill ct_fill = new CT_fill();
            // The caller's FillKey object itself becomes the new fill's key, not a copy, so later
            // changes to that object show in this fill.
            ct_fill.fillKey = fillKey;

            ct_fill.SetParent(this, "fill");

            // Each kind of child is created only when its selector is above 0, so a key with all
            // three at zero yields a fill element with no children.
            if (ct_fill.fillKey.attr.patternType > 0)
            {
                ct_fill.patternFill = ct_fill.CreatePatternFill(ct_fill.fillKey.attr);
            }

            if (ct_fill.fillKey.attr.gradientFillType > 0)
            {
                ct_fill.gradientFill = ct_fill.CreateGradientFill(ct_fill.fillKey.attr);
            }

            if (ct_fill.fillKey.attr.imageId > 0)
            {
                ct_fill.imageFill = ct_fill.CreateImageFill(ct_fill.fillKey.attr);
            }

            ct_fill.orgTblNo = count;

            this.SetModify();
            // Adding to both lists keeps their sizes equal, so the next call skips the rebuild.
            this.AddChild(ct_fill);
            this.SortedAddChild(ct_fill, searchTable);

            return count;
        }

        internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
        {
            CT_fill f1 = (CT_fill)item1;
            CT_fill f2 = (CT_fill)item2;

            return CT_fill.Compare(f1, f2);
        }
    }
}

/*
 * Reads the root comments element: its commentList child is stored in the commentList field
 * through the child-node helper, and all other attributes and children are kept generically.
 * ChangeAddress is the entry point for shifting comment addresses after rows or columns change. It
 * forwards to the list, or returns false when no list was read.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class CT_comments : XlsxBase
    {
        /// <summary>
        /// Set only when a commentList child element was read.
        /// </summary>
        internal CT_commentList commentList;

        public CT_comments()
        {
        }

        public CT_comments(XmlReader reader, XlsxBase parent)
        {
            this.SetParent(parent, null);
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed && disposing)
            {
                // This method clears only the field; it makes no Dispose call on commentList
                // itself.
                this.commentList = null;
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
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                reader.MoveToElement();
            }
            if (!reader.IsEmptyElement)
            {
                while (reader.Read())
                {
                    if (reader.NodeType == XmlNodeType.EndElement)
                    {
                        break;
                    }
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        string name = reader.Name;
                        if (name != null)
                        {
                            // Only an element named exactly commentList is typed; any other child
                            // element, including one with a null name, goes to the generic list.
                            if (!(name == "commentList"))
                            {
                                base.AppendDefaultNodeList(reader, null, -1, false);
                            }
                            else
                            {
                                base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_commentList>(ref this.commentList, reader);
                            }
                        }
                        else
                        {
                            base.AppendDefaultNodeList(reader, null, -1, false);
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// false means there was no list to update. Otherwise the list's result is returned, which
        /// is always true.
        /// </summary>
        internal bool ChangeAddress(int baseX, int baseY, int deleteXCount, int deleteYCount, int moveXCount, int moveYCount)
        {
            if (this.commentList == null)
            {
                return false;
            }
            return this.commentList.ChangeAddress(baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount);
        }
    }
}

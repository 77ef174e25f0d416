/*
 * Reads a commentList element: comment children become CT_comment nodes through the child-array
 * helper, and all other content is kept generically. ChangeAddress passes a row or column shift to
 * every comment in mainNodeList and removes each comment whose own ChangeAddress returns 2. It
 * returns true in every case.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class CT_commentList : XlsxBase
    {
        public CT_commentList()
        {
        }

        public CT_commentList(XmlReader reader, XlsxBase parent)
        {
            this.SetParent(parent, null);
            this.GetElementData(reader);
        }

        /// <summary>
        /// Adds nothing to the base disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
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
                            if (!(name == "comment"))
                            {
                                base.AppendDefaultNodeList(reader, null, -1, false);
                            }
                            else
                            {
                                base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_comment>(reader);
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
        /// The cast at the loop head needs every non-null entry in mainNodeList to be a CT_comment.
        /// An entry of any other type throws InvalidCastException.
        /// </summary>
        internal bool ChangeAddress(int baseX, int baseY, int deleteXCount, int deleteYCount, int moveXCount, int moveYCount)
        {
            int mainChildCount = base.GetMainChildCount();
            for (int i = 0; i < mainChildCount; i++)
            {
                CT_comment node = (CT_comment) base.mainNodeList[i];
                if ((node != null) && (node.ChangeAddress(baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount) == 2))
                {
                    // RemoveAt shifts the next comment into slot i, so i is stepped back and the
                    // bound is reduced. Example: with three comments, if the one at 1 is removed,
                    // the former third moves to 1, i returns to 0 and then 1, and the bound
                    // becomes 2.
                    base.mainNodeList.RemoveAt(i);
                    i--;
                    mainChildCount--;
                }
            }
            return true;
        }
    }
}

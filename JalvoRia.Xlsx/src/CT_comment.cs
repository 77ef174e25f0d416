/*
 * Reads a comment element: the ref attribute goes into reference, text children go through the
 * child-array helper, and everything else is kept generically. After parsing, SetRef turns the A1
 * reference into rx and ry. ChangeAddress shifts that reference when rows or columns are inserted
 * or deleted. It treats the comment as a one-cell range for FormulaCtrl.ChangeAddressXYW, writes
 * the new A1 text back and marks the node modified. Its result code goes back to CT_commentList,
 * which drops the comment on 2.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System.Drawing.Imaging;
    using System.Xml;

    internal class CT_comment : XlsxBase
    {
        /// <summary>
        /// The ref attribute holding the A1-style cell address of the comment.
        /// </summary>
        internal XlsxBaseAttr reference;
        internal CT_text text;
        /// <summary>
        /// rx and ry hold the two coordinates A1toXY yields; rx is -1 when the reference cannot be
        /// parsed.
        /// </summary>
        internal int ry;
        internal int rx;

        public CT_comment()
        {
        }

        public CT_comment(XmlReader reader, XlsxBase parent)
        {
            this.SetParent(parent, null);
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed && disposing)
            {
                this.text = null;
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
                        if (name == "ref")
                        {
                            // The continue keeps ref from also being learned as a generic
                            // attribute.
                            base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.reference, reader);
                            continue;
                        }
                    }
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                reader.MoveToElement();
            }
            if (reader.IsEmptyElement)
            {
                // An empty comment element returns here before SetRef, so rx and ry keep their
                // default 0 rather than -1.
                return true;
            }
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement)
                {
                    break;
                }
                if (reader.NodeType == XmlNodeType.Element)
                {
                    string name2 = reader.Name;
                    if (name2 != null)
                    {
                        if (!(name2 == "text"))
                        {
                            base.AppendDefaultNodeList(reader, null, -1, false);
                        }
                        else
                        {
                            base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_text>(reader);
                        }
                    }
                    else
                    {
                        base.AppendDefaultNodeList(reader, null, -1, false);
                    }
                }
            }
            // Runs only after every attribute has been read, so reference is already filled.
            this.SetRef();
            return true;
        }

        internal void SetRef()
        {
            // Both start at -1. If parsing fails, rx is forced back to -1 and ry keeps whatever
            // A1toXY left.
            this.rx = this.ry = -1;
            int relationPos = 0;
            if (!XlsxShared.A1toXY(this.reference.value, ref this.rx, ref this.ry, ref relationPos))
            {
                this.rx = -1;
            }
        }

        /// <summary>
        /// Returns 0 without changing anything when reference is not valid or not parsable.
        /// Otherwise it returns ChangeAddressXYW's code.
        /// </summary>
        internal int ChangeAddress(int baseX, int baseY, int deleteXCount, int deleteYCount, int moveXCount, int moveYCount)
        {
            if (!XlsxBaseAttr.IsValid(this.reference))
            {
                return 0;
            }
            int result;
            int sx = -1;
            int sy = -1;
            int ex = -1;
            int ey = -1;
            int relationPos = 0;
            if (!XlsxShared.A1toXY(this.reference.value, ref sx, ref sy, ref relationPos))
            {
                return 0;
            }
            // The end corner copies the start, so the call treats the comment as a single-cell
            // range; the end values are not read afterwards.
            ex = sx;
            ey = sy;
            if ((result = FormulaCtrl.ChangeAddressXYW(baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount, ref sx, ref sy, 3, ref ex, ref ey, 3, false)) == 0 || result == 2)
            {
                return result;
            }
            XlsxShared.Cells cells = new XlsxShared.Cells();
            cells.SetXY(sx, sy);
            // The moved coordinates are rendered back to A1 text, and SetModify flags the node so
            // the change is saved.
            this.reference.value = cells.GetName();
            base.SetModify();
            return result;
        }
    }
}

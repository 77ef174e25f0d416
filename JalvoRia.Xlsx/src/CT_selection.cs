/*
 * Reads a selection element's attributes. activeCell and sqref are kept in their own fields, and
 * every other attribute is passed to LearnAttribute. Only the start tag is read; child nodes are
 * not consumed.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System.Xml;
    internal class CT_selection : XlsxBase
    {
        internal XlsxBaseAttr activeCell;
        internal XlsxBaseAttr activeCellId;
        internal XlsxBaseAttr pane;
        internal XlsxBaseAttr simple;
        internal XlsxBaseAttr sqref;

        public CT_selection()
        {
        }

        public CT_selection(XmlReader reader, XlsxBase parent)
        {
            base.SetParent(parent, null);
            this.GetElementData(reader);
        }

        internal override bool GetElementData(XmlReader reader)
        {
            base.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int capacity = reader.AttributeCount;
                for (int i = 0; i < capacity; i++)
                {
                    reader.MoveToAttribute(i);
                    string str;
                    // A null name skips both checks and goes straight to LearnAttribute. The
                    // continue statements stop a matched attribute from also being learned
                    // generically.
                    if ((str = reader.Name) != null)
                    {
                        if (str == "activeCell")
                        {
                            base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.activeCell, reader);
                            continue;
                        }
                        if (str == "sqref")
                        {
                            base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.sqref, reader);
                            continue;
                        }
                    }
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                // Puts the reader back on the element after the attribute walk, so the caller
                // continues from the selection element itself.
                reader.MoveToElement();
            }
            return true;
        }
    }
}

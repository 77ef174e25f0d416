/*
 * Reads a comment's text element. The t child goes into the t field, r children go through the
 * child-array helper, and attributes and all other children are kept generically. CT_comment
 * gathers these nodes through its own child-array helper.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class CT_text : XlsxBase
    {
        internal CT_t t;

        public CT_text()
        {
        }

        public CT_text(XmlReader reader, XlsxBase parent)
        {
            this.SetParent(parent, null);
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed && disposing)
            {
                // Only the text field reference is cleared before the base disposal runs.
                this.t = null;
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
                    // Every attribute is kept by name and value, whatever its name.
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
                            // The continue statements skip the generic append for t and r. An
                            // element with any other name, or a null name, falls through to
                            // AppendDefaultNodeList.
                            if (!(name == "r"))
                            {
                                if (name == "t")
                                {
                                    base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_t>(ref this.t, reader);
                                    continue;
                                }
                            }
                            else
                            {
                                base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_r>(reader);
                                continue;
                            }
                        }
                        base.AppendDefaultNodeList(reader, null, -1, false);
                    }
                }
            }
            return true;
        }
    }
}

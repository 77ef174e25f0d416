/*
 * Reads a sheetViews container. Its attributes all go to LearnAttribute, and each sheetView child
 * is parsed as a CT_sheetView through GET_ELEMNTDATA_MACRO_CHILD_ARRAY. Any other child element is
 * kept through AppendDefaultNodeList.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System.Xml;
    internal class CT_sheetViews : XlsxBase
    {
        internal CT_sheetView sheetView;

        public CT_sheetViews()
        {
        }

        public CT_sheetViews(XmlReader reader, XlsxBase parent)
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
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                // Back on the element, so that the empty-element test below applies to sheetViews
                // itself.
                reader.MoveToElement();
            }
            if (!reader.IsEmptyElement)
            {
                // The loop ends at the first EndElement the reader reports; an empty element skips
                // the loop entirely.
                while (reader.Read())
                {
                    if (reader.NodeType == XmlNodeType.EndElement)
                    {
                        break;
                    }
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        string str;
                        if (((str = reader.Name) != null) && (str == "sheetView"))
                        {
                            base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_sheetView>(reader);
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
    }
}

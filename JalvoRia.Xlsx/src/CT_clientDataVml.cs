/*
 * Reads one element and keeps all of it generically: each attribute goes to LearnAttribute and
 * each child element to AppendDefaultNodeList, since this class has no typed fields.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class CT_clientDataVml : XlsxBase
    {
        public CT_clientDataVml()
        {
        }

        public CT_clientDataVml(XmlReader reader, XlsxBase parent)
        {
            this.SetParent(parent, null);
            this.GetElementData(reader);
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
                // Returns the reader from its last attribute to the element itself, so
                // IsEmptyElement and Read act on the element.
                reader.MoveToElement();
            }
            if (!reader.IsEmptyElement)
            {
                while (reader.Read())
                {
                    // The loop ends at the first EndElement the reader reaches after the child
                    // elements have been handed off.
                    if (reader.NodeType == XmlNodeType.EndElement)
                    {
                        break;
                    }
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        base.AppendDefaultNodeList(reader, null, -1, false);
                    }
                }
            }
            return true;
        }
    }
}

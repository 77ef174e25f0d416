/*
 * Holds the ref attribute of a dimension element and converts it on request into start and end
 * coordinates. The reader constructor sets the parent and then parses straight away. SetRef must
 * run after reference has been filled, before rsx, rsy, rex or rey mean anything.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System.Xml;
    internal class CT_dimension : XlsxBase
    {
        internal XlsxBaseAttr reference;
        /// <summary>
        /// These are filled by SetRef and are -1 until then. rsx stays -1 when the ref value cannot
        /// be converted.
        /// </summary>
        internal int rsx = -1;
        internal int rsy = -1;
        internal int rex = -1;
        internal int rey = -1;

        public CT_dimension()
        {
        }

        public CT_dimension(XmlReader reader, XlsxBase parent)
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
                    if (((str = reader.Name) != null) && (str == "ref"))
                    {
                        base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.reference, reader);
                    }
                    else
                    {
                        base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                    }
                }
                // Moves the reader from the last attribute back to the element, so that
                // IsEmptyElement below tests the element itself.
                reader.MoveToElement();
            }
            if (!reader.IsEmptyElement)
            {
                // Child elements are not interpreted; each one is kept through
                // AppendDefaultNodeList. The first EndElement the reader reports ends the scan.
                while (reader.Read())
                {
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

        internal void SetRef()
        {
            int rszw = 0;
            int rszh = 0;
            // Resetting first means a failed conversion keeps no coordinates from an earlier call.
            // reference must be non-null here, or reading .value throws.
            this.rsx = this.rsy = this.rex = this.rey = -1;
            if (!XlsxShared.A1toXYW(this.reference.value, ref this.rsx, ref this.rsy, ref this.rex, ref this.rey, ref rszw, ref rszh))
            {
                this.rsx = -1;
            }
        }
    }
}

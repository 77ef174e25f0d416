/*
 * Reads a latin font element's typeface, pitchFamily and charset attributes into fields. Other
 * attributes are kept by LearnAttribute, and no child content is read.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_latin : XlsxBase
    {
        internal XlsxBaseAttr typeface; // ST_TextTypeface
        internal XlsxBaseAttr pitchFamily; // ST_PitchFamily
        internal XlsxBaseAttr charset; // xsd:byte

        public CT_latin() { }
		public CT_latin(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
        internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);
			
            if (reader.HasAttributes)
			{
                int attrCount = reader.AttributeCount;
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
                    // A switch on a string is case-sensitive and exact, so "Typeface" would be
                    // learned as an unknown attribute.
                    switch(reader.Name)
					{
						case "typeface":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref typeface, reader);
                            break;
						case "pitchFamily":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref pitchFamily, reader);
                            break;
						case "charset":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref charset, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                reader.MoveToElement();
			}
			// There is no child loop, so the method returns with the reader on this element and
			// any inner content is not read here.
			return true;
		}
    }
}

/*
 * Reads a rectangle given by four edge attributes, b, l, r and t, into fields. Other attributes
 * are learned and no child content is read. CT_gradFill uses it for tileRect and CT_path for
 * fillToRect.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_tileRect : XlsxBase
    {
        internal XlsxBaseAttr b; // ST_Percentage
        internal XlsxBaseAttr l; // ST_Percentage
        internal XlsxBaseAttr r; // ST_Percentage
        internal XlsxBaseAttr t; // ST_Percentage
        public CT_tileRect() { }
		public CT_tileRect(XmlReader reader, XlsxBase parent)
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
                    // The single-letter names are matched one at a time as they are met, so the
                    // order of attributes in the XML does not matter.
                    switch(reader.Name)
					{
						case "b":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref b, reader);
                            break;
						case "l":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref l, reader);
                            break;
						case "r":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r, reader);
                            break;
						case "t":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref t, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                reader.MoveToElement();
			}
			return true;
		}
    }
}

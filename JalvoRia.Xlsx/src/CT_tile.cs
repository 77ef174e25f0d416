/*
 * Reads a tile fill element's six attributes into fields by name: the alignment, the flip mode,
 * the sx and sy scales and the tx and ty offsets. Unknown attributes are learned, and child
 * content is not read.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_tile : XlsxBase
    {
        internal XlsxBaseAttr algn; // ST_RectAlignment
        internal XlsxBaseAttr flip; // ST_TileFlipMode
        internal XlsxBaseAttr sx; // ST_Percentage
        internal XlsxBaseAttr sy; // ST_Percentage
        internal XlsxBaseAttr tx; // ST_Coordinate
        internal XlsxBaseAttr ty; // ST_Coordinate
        public CT_tile() { }
		public CT_tile(XmlReader reader, XlsxBase parent)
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
                    // Each attribute is kept as read, and the percentage or coordinate text is not
                    // converted to numbers here.
                    switch(reader.Name)
					{
						case "algn":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref algn, reader);
                            break;
						case "flip":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref flip, reader);
                            break;
						case "sx":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sx, reader);
                            break;
						case "sy":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sy, reader);
                            break;
						case "tx":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref tx, reader);
                            break;
						case "ty":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref ty, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                // Puts the reader back on the element after the attribute walk, which is where the
                // caller resumes.
                reader.MoveToElement();
			}
			return true;
		}
    }
}

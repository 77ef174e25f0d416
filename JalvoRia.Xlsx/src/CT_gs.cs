/*
 * Reads one gradient stop element: its pos and corresponds attributes, plus a colour child of one
 * of six kinds. The hslClr, prstClr, schemeClr, srgbClr and sysClr children share the CT_schemeClr
 * class, while scrgbClr has its own. Each child goes to the field named after its tag. CT_gsLst
 * reads its a:gs children as CT_gs through its array macro.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_gs : XlsxBase
    {
        internal XlsxBaseAttr pos; // ST_Percentage
        internal XlsxBaseAttr corresponds; // ST_PathShadeType
        internal CT_schemeClr hslClr;
        internal CT_schemeClr prstClr;
        internal CT_schemeClr schemeClr;
        internal CT_scrgbClr scrgbClr;
        internal CT_schemeClr srgbClr;
        internal CT_schemeClr sysClr;
        public CT_gs() { }
		public CT_gs(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
        protected override void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                if(disposing)
                {
                	if(hslClr != null) hslClr = null;
                	if(prstClr != null) prstClr = null;
                	if(schemeClr != null) schemeClr = null;
                	if(scrgbClr != null) scrgbClr = null;
                	if(srgbClr != null) srgbClr = null;
                	if(sysClr != null) sysClr = null;
 
                }
            }
            base.Dispose (disposing);
        }
        
        internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);
			
            // With no attributes the loop is skipped, so on a newly constructed node pos and
            // corresponds stay null.
            if (reader.HasAttributes)
			{
                int attrCount = reader.AttributeCount;
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
                    switch(reader.Name)
					{
						case "pos":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref pos, reader);
                            break;
						case "corresponds":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref corresponds, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while(reader.Read())
				{
					if(reader.NodeType == XmlNodeType.EndElement) break;
					if(reader.NodeType != XmlNodeType.Element)  continue;
					switch(reader.Name)
					{
						// Each colour kind lands in its own field by tag name, so differently
						// named colours in one stop are each kept.
						case "a:hslClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref hslClr, reader);						
							break;
						case "a:prstClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref prstClr, reader);						
							break;
						case "a:schemeClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref schemeClr, reader);						
							break;
						case "a:scrgbClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_scrgbClr>(ref scrgbClr, reader);						
							break;
						case "a:srgbClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref srgbClr, reader);						
							break;
						case "a:sysClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref sysClr, reader);						
							break;
						// Any child not listed above is kept as a generic node rather than
						// dropped.
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}
    }
}

/*
 * Reads a gradient fill element into typed fields: the flip and rotWithShape attributes and the
 * gsLst, lin, path and tileRect children. Unrecognised attributes and children are kept through
 * LearnAttribute and AppendDefaultNodeList. Dispose drops the child references before the base
 * class cleanup runs.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_gradFill : XlsxBase
    {
        internal XlsxBaseAttr flip; // ST_TileFlipMode
        internal XlsxBaseAttr rotWithShape; // xsd:boolean
        internal CT_gsLst gsLst;
        internal CT_lin lin;
        internal CT_path path;
        internal CT_tileRect tileRect;
        public CT_gradFill() { }
		public CT_gradFill(XmlReader reader, XlsxBase parent)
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
                	if(gsLst != null) gsLst = null;
                	if(lin != null) lin = null;
                	if(path != null) path = null;
                	if(tileRect != null) tileRect = null;
 
                }
            }
            base.Dispose (disposing);
        }
        internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);
			
            if (reader.HasAttributes)
			{
                int attrCount = reader.AttributeCount;
                // Attributes are visited by index. Each known name is stored by reference in its
                // field, and any other name is kept with its value through LearnAttribute.
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
                    switch(reader.Name)
					{
						case "flip":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref flip, reader);
                            break;
						case "rotWithShape":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rotWithShape, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                reader.MoveToElement();
			}
			// A self-closing element has no content, so the child loop is skipped; calling Read
			// there would move past this element.
			if (!reader.IsEmptyElement)
			{
				while(reader.Read())
				{
					if(reader.NodeType == XmlNodeType.EndElement) break;
					// Text, whitespace and comment nodes between children are skipped.
					if(reader.NodeType != XmlNodeType.Element)  continue;
					switch(reader.Name)
					{
						case "a:gsLst":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_gsLst>(ref gsLst, reader);						
							break;
						case "a:lin":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lin>(ref lin, reader);						
							break;
						case "a:path":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_path>(ref path, reader);						
							break;
						case "a:tileRect":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_tileRect>(ref tileRect, reader);						
							break;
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

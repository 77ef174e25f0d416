/*
 * Reads a path gradient element. The path attribute goes into a field, and the a:fillToRect child
 * becomes a CT_tileRect, the same four-edge class CT_gradFill uses for tileRect. Other content is
 * kept generically, and Dispose drops fillToRect.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_path : XlsxBase
    {
        internal XlsxBaseAttr path; // ST_PathShadeType
        internal CT_tileRect fillToRect;
        public CT_path() { }
		public CT_path(XmlReader reader, XlsxBase parent)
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
                	if(fillToRect != null) fillToRect = null;
 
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
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
                    switch(reader.Name)
					{
						// This is the path attribute of this element, not the CT_path child field
						// of the same name held by CT_gradFill.
						case "path":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref path, reader);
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
						// fillToRect has the same b, l, r and t layout as a tile rectangle, so
						// CT_tileRect parses it.
						case "a:fillToRect":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_tileRect>(ref fillToRect, reader);						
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

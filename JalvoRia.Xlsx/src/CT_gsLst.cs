/*
 * Reads a gradient stop list element. No attributes map to fields, and each a:gs child is parsed
 * as a CT_gs through the array macro, since the class has no field for stops.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_gsLst : XlsxBase
    {
        public CT_gsLst() { }
		public CT_gsLst(XmlReader reader, XlsxBase parent)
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
					// Every attribute goes to LearnAttribute, because this class names none.
					LearnAttribute(reader.Name, reader.Value);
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
						case "a:gs":
							// Uses the array macro instead of a ref field, since a list can hold
							// more than one stop.
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_gs>(reader);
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

/*
 * Reads a group shape property element: the bwMode attribute and the solidFill, noFill and
 * blipFill children, matched with the xdr: prefix. Other attributes and children go to the generic
 * LearnAttribute and AppendDefaultNodeList stores. Dispose also clears the gradFill and xfrm
 * references together with the parsed children.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_grpSpPr : XlsxBase
    {
        internal XlsxBaseAttr bwMode; // ST_BlackWhiteMode
        internal XlsxBase noFill;
        internal CT_gradFill gradFill;
        internal CT_solidFill solidFill;
        internal CT_xfrm xfrm;
        internal CT_blipFill blipFill;
        public CT_grpSpPr() { }
		public CT_grpSpPr(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
        protected override void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                // Child references are dropped only on a managed dispose; the base Dispose runs in
                // either case.
                if(disposing)
                {
                	if(noFill != null) noFill = null;
                	if(gradFill != null) gradFill = null;
                	if(solidFill != null) solidFill = null;
                	if(xfrm != null) xfrm = null;
                	if(blipFill != null) blipFill = null;
 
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
						case "bwMode":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref bwMode, reader);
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
						// Child names here carry the xdr: prefix, so the same fills written with
						// another prefix, such as a:, fall to the default branch.
						case "xdr:solidFill":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_solidFill>(ref solidFill, reader);						
							break;
						case "xdr:noFill":
							// noFill has no typed class and is held as a plain XlsxBase node.
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<XlsxBase>(ref noFill, reader);						
							break;
						case "xdr:blipFill":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_blipFill>(ref blipFill, reader);						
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

/*
 * Parses a blip fill element from an XmlReader into typed fields and builds new child nodes for
 * it. Reading fills the dpi and rotWithShape attributes and the blip, stretch, srcRect and tile
 * children. Anything else goes to the generic LearnAttribute and AppendDefaultNodeList stores.
 * CreateBlip and CreateStretch each append a new child to this node and mark it modified. They
 * return the child for the caller to keep.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_blipFill : XlsxBase
    {
        internal XlsxBaseAttr dpi; // xsd:unsignedInt
        internal XlsxBaseAttr rotWithShape; // xsd:boolean
        internal CT_blip blip;
        internal CT_stretch stretch;
        internal CT_COMMON_has_rect_only srcRect;
        internal CT_tile tile;

        public CT_blipFill() { }

		public CT_blipFill(XmlReader reader, XlsxBase parent)
		{
			// The parent is linked first, so GetElementData runs on a node that is already
			// attached.
			this.SetParent(parent);
			GetElementData(reader);
		}

        protected override void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                if(disposing)
                {
                	if(blip != null) blip = null;
                	if(srcRect != null) srcRect = null;
                	if(stretch != null) stretch = null;
                	if(tile != null) tile = null;
 
                }
            }
            base.Dispose (disposing);
        }
        internal override bool GetElementData(XmlReader reader)
		{
			// Records the element name while the reader is still on the start tag, because the
			// attribute moves below change what reader.Name returns.
			this.SetOriginalNodeName(reader);
			
            if (reader.HasAttributes)
			{
                int attrCount = reader.AttributeCount;
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
                    switch(reader.Name)
					{
						case "dpi":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref dpi, reader);
                            break;
						case "rotWithShape":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rotWithShape, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                // Moves back from the last attribute to the element, because IsEmptyElement and
                // Read below must start from the element node.
                reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while(reader.Read())
				{
					// The first end tag met here is taken as this element's close. The loop
					// therefore relies on each child handler consuming its own subtree; otherwise
					// a child's closing tag would end this element early.
					if(reader.NodeType == XmlNodeType.EndElement) break;
					if(reader.NodeType != XmlNodeType.Element)  continue;
					switch(reader.Name)
					{
						// Names are compared as prefixed qualified names, so a blip written under
						// a different prefix falls to the default branch.
						case "a:blip":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_blip>(ref blip, reader);						
							break;
						case "a:stretch":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_stretch>(ref stretch, reader);						
							break;
						case "a:srcRect":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_rect_only>(ref srcRect, reader);						
							break;
						case "a:tile":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_tile>(ref tile, reader);						
							break;
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

        internal CT_blip CreateBlip(string tagName, XlsxDrawValue drawValue)
        {
            CT_blip rc = new CT_blip();
			rc.m_xmlns_r = new XlsxBaseAttr();
			rc.r_embed = new XlsxBaseAttr();
			rc.SetParent(this, tagName);
            // The new node goes into the generic child list, not into the blip field, so callers
            // keep the returned node.
            this.AppendDefaultNodeList(null, rc);

			rc.m_xmlns_r.value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
			rc.r_embed.value = "rId0";

			// Each attribute is registered by name with its attribute object, not with a separate
			// string value.
			rc.LearnAttribute("xmlns:r", null, rc.m_xmlns_r);
			rc.LearnAttribute("r:embed", null, rc.r_embed);

			this.SetModify();
			return rc;
        }
        internal CT_stretch CreateStretch(string tagName, XlsxDrawValue drawValue)
        {
            CT_stretch rc = new CT_stretch();
			rc.SetParent(this, tagName);
            this.AppendDefaultNodeList(null, rc);

			// The stretch gets its fillRect child at once, and that result is stored in the
			// stretch's own field.
			rc.fillRect = rc.CreateFillRect("a:fillRect", drawValue);

			this.SetModify();
			return rc;
        }
	}
}

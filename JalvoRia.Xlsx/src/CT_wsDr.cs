/*
 * Reads the root element of a worksheet drawing part and creates new anchored drawings in it.
 * GetElementData hands every twoCellAnchor, oneCellAnchor and mc:AlternateContent child to the
 * array helper, then closes the reader when the root ends. CreateTwoCellAnchor uses the Create
 * methods of CT_twoCellAnchor to build an anchor with its editAs attribute, start and end
 * positions, picture or shape content, and a trailing clientData. GetMainNode scans mainNodeList
 * by name prefix, using an index held by the caller.
 */
using System;
using System.Xml;

namespace JalvoRia.Xlsx
{
    class CT_wsDr : XlsxBase
    {
        public CT_wsDr() : base() { }
        public CT_wsDr(XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                for (int attrIdx = reader.AttributeCount, i = 0; i < attrIdx; i++)
                {
                    reader.MoveToAttribute(i);
                    this.LearnAttribute(reader.Name, reader.Value);
                }
                reader.MoveToElement();
            }
            if (reader.IsEmptyElement) return true;
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement) break;
                if (reader.NodeType != XmlNodeType.Element) continue;
                switch (reader.Name)
                {
                    case "xdr:twoCellAnchor":
                        this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_twoCellAnchor>(reader);
                        break;
                    case "xdr:oneCellAnchor":
                        // A one-cell anchor is read with the same CT_twoCellAnchor class.
                        this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_twoCellAnchor>(reader);
                        break;
	                case "mc:AlternateContent":
		                GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_AlternateContent>(reader);
		                break;
                    default:
                        this.AppendDefaultNodeList(reader, null);
                        break;
                }
            }
            // Closes the reader after the root's end tag, so the caller can read nothing more from
            // it. A self-closing root returns earlier and leaves the reader open.
            reader.Close();
            return true;
        }
        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            return SetDefaultElementData(entry, xml, namespaceURI);
        }
        /// <summary>
        /// Children are created in the order from, to, drawing content, then clientData. For
        /// Connect, Group, GraphicFrame and any other draw type no content is added, so the anchor
        /// gets only its positions and clientData.
        /// </summary>
        internal CT_twoCellAnchor CreateTwoCellAnchor(string tagName, string editAs, XlsxDrawValue drawValue)
        {
            CT_twoCellAnchor twoCellAnchor;
            twoCellAnchor = new CT_twoCellAnchor();
            // The attribute object is created and filled before LearnAttribute so that it is
            // registered together with its value.
            twoCellAnchor.editAs = new XlsxBaseAttr();
            twoCellAnchor.SetParent(this, tagName);
            twoCellAnchor.editAs.value = editAs;
            twoCellAnchor.LearnAttribute("editAs", null, twoCellAnchor.editAs);
            AddChild(twoCellAnchor, -1);
            twoCellAnchor.from = twoCellAnchor.CreateFrom("xdr:from", drawValue.from);
            twoCellAnchor.to = twoCellAnchor.CreateFrom("xdr:to", drawValue.to);

            switch (drawValue.DrawType)
            {
                case XlsxDrawType.Picture:
                    twoCellAnchor.CreatePic("xdr:pic", drawValue);
                    break;
                case XlsxDrawType.Shape:
                    twoCellAnchor.CreateSp("xdr:sp", drawValue);
                    break;
	            case XlsxDrawType.Connect:
		            break;
	            case XlsxDrawType.Group:
		            break;
                case XlsxDrawType.GraphicFrame:
		            break;
                default:
                    break;
            }
            twoCellAnchor.CreateClientData("xdr:clientData", drawValue);
            SetModify();
            return twoCellAnchor;
        }
        /// <summary>
        /// Returns the first node at or after index whose name starts with prefix, and leaves index
        /// on it; the caller must step past it before calling again. For example, with names [a:x,
        /// xdr:pic] and prefix "xdr:", index 0 becomes 1. When nothing matches, index ends equal to
        /// the count and null is returned.
        /// </summary>
        internal XlsxBase GetMainNode(string prefix, ref int index)
        {
            while (index < mainNodeList.Count)
            {
                if (mainNodeList[index].nodeName.StartsWith(prefix) == true) return mainNodeList[index];
                index++;
            }
            return null;
        }
    }
}

/*
 * Reads a cell anchor from an XmlReader and builds new anchor content for writing. GetElementData
 * keeps the editAs attribute, the from and to positions, and a single sp child in fields. It hands
 * pictures, frames, groups, connectors and clientData to the array helper.
 * CT_wsDr.CreateTwoCellAnchor calls the Create methods on a freshly parented anchor. Each method
 * makes a child, attaches it to this anchor, fills it from the draw position or draw value, and
 * calls SetModify.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    class CT_twoCellAnchor : XlsxBase
    {
        internal XlsxBaseAttr editAs;
        internal CT_clientData clientData;
        internal CT_from from;
        /// <summary>
        /// The end position uses the CT_from type as well; the parse below builds it from the
        /// xdr:to element.
        /// </summary>
        internal CT_from to;
        internal CT_sp sp;

        public CT_twoCellAnchor() : base() { }
        public CT_twoCellAnchor(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.clientData = null;
                    this.from = null;
                    this.to = null;
                }
            }
            base.Dispose(disposing);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes == true)
            {
                for (int attrIdx = reader.AttributeCount, i = 0; i < attrIdx; i++)
                {
                    reader.MoveToAttribute(i);
                    switch (reader.Name)
                    {
                        case "editAs":
                            this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref editAs, reader);
                            break;
                        default:
                            this.LearnAttribute(reader.Name, reader.Value);
                            break;
                    }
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
                    case "xdr:from":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_from>(ref this.from, reader);
                        break;
                    // The end position has the same structure as the start, so it is read into a
                    // second CT_from.
                    case "xdr:to":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_from>(ref this.to, reader);
                        break;
	                case "xdr:graphicFrame":
		                GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_graphicFrame>(reader);
		                break;
	                case "xdr:grpSp":
		                GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_grpSp>(reader);
		                break;
	                case "xdr:pic":
		                GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_pic>(reader);
		                break;
                    // Unlike the other drawing objects, a shape is kept in the sp field through
                    // the single-node helper.
                    case "xdr:sp":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_sp>(ref this.sp, reader);
                        break;
                    case "xdr:cxnSp":
                        GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_cxnSp>(reader);
                        break;
	                // clientData is read through the array helper, so the clientData field is not
	                // filled by this parse.
	                case "xdr:clientData":
		                GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_clientData>(reader);
		                break;
                    default:
                        this.AppendDefaultNodeList(reader, null);
                        break;
                }
            }
            return true;
        }
        /// <summary>
        /// Builds a position node named tagName with col, colOff, row and rowOff children and
        /// writes each number as text. For example, a drawPos with col 3 and rowOff 0 gives the
        /// values "3" and "0". The node is registered through AppendDefaultNodeList, while the
        /// other Create methods use AddChild. The caller stores the result in from or to.
        /// </summary>
        internal CT_from CreateFrom(string tagName, XlsxDrawPos drawPos)
        {
            CT_from node;

            node = new CT_from();
            node.SetParent(this, tagName);
            AppendDefaultNodeList(null, node);
            node.col = (CT_value)node.CreateChild("xdr:col");
            node.colOff = (CT_value)node.CreateChild("xdr:colOff");
            node.row = (CT_value)node.CreateChild("xdr:row");
            node.rowOff = (CT_value)node.CreateChild("xdr:rowOff");
            node.col.nodeValue = (drawPos.col).ToString();
            node.colOff.nodeValue = (drawPos.colOff).ToString();
            node.row.nodeValue = (drawPos.row).ToString();
            node.rowOff.nodeValue = (drawPos.rowOff).ToString();
            // Calls SetModify once the node is attached and all four values are filled.
            SetModify();
            return node;
        }
        /// <summary>
        /// Attaches a new picture with AddChild, then fills its non-visual properties, image fill
        /// and shape properties from drawValue in that order.
        /// </summary>
        internal CT_pic CreatePic(string tagName, XlsxDrawValue drawValue)
        {
            CT_pic node;

            node = new CT_pic();
            node.SetParent(this, tagName);
            AddChild(node, -1);
            node.nvPicPr = node.CreateNvPicPr("xdr:nvPicPr", drawValue);
            node.blipFill = node.CreateBlipFill("xdr:blipFill", drawValue);
            node.spPr = node.CreateSpPr("xdr:spPr", drawValue);
            SetModify();
            return node;
        }
        /// <summary>
        /// Attaches a new shape with AddChild and fills its non-visual properties, shape properties
        /// and style from drawValue.
        /// </summary>
        internal CT_sp CreateSp(string tagName, XlsxDrawValue drawValue)
        {
            CT_sp node;

            node = new CT_sp();
            node.SetParent(this, tagName);
            AddChild(node, -1);
            node.nvSpPr = node.CreateNvSpPr("xdr:nvSpPr", drawValue);
            node.spPr = node.CreateSpPr("xdr:spPr", drawValue);
            node.style = node.CreateStyle("xdr:style", drawValue);
            // A text body is added only when drawValue.isTextBox is true; other shapes get none.
            if (drawValue.isTextBox != false) node.txBody = node.CreateTxBody("xdr:txBody", drawValue);
            SetModify();
            return node;
        }
        /// <summary>
        /// Adds an empty clientData node; drawValue is not read.
        /// </summary>
        internal CT_clientData CreateClientData(string tagName, XlsxDrawValue drawValue)
        {
            CT_clientData node;

            node = new CT_clientData();
            node.SetParent(this, tagName);
            AddChild(node, -1);
            SetModify();
            return node;
        }
    }
}

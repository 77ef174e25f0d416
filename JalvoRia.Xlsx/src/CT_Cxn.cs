/*
 * Reads a drawing connector element and its non-visual properties block from an XmlReader into an
 * object tree. CT_cxnSp picks out the fPublished and macro attributes and the nvCxnSpPr, spPr and
 * style children, and hands each child to a typed node built by the base helpers. CT_nvCxnSpPr
 * does the same for its two property children. Any other attribute goes to LearnAttribute, and any
 * other child element goes to AppendDefaultNodeList. Both constructors set the parent before
 * parsing, and CT_cxnSp sets its draw type first, so both are in place while child nodes are
 * built.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// Holds the two non-visual property children of a connector; each field is null until its
    /// element is read or after disposal.
    /// </summary>
    class CT_nvCxnSpPr : XlsxBase
    {
        internal CT_cNvCxnSpPr cNvCxnSpPr;
        internal CT_cNvPr cNvPr;

        public CT_nvCxnSpPr() : base() { }
        /// <summary>
        /// The parent is set before parsing, so nodes built during GetElementData can already walk
        /// up the tree.
        /// </summary>
        public CT_nvCxnSpPr(XmlReader reader, XlsxBase parent) : base()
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
                    this.cNvCxnSpPr = null;
                    this.cNvPr = null;
                }
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Reads attributes first, then child elements. The loop stops at the first end tag it
        /// meets, which is taken as this element's own close. Returns true on every path.
        /// </summary>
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
                // Moves back from the last attribute to the element. IsEmptyElement is false while
                // the reader sits on an attribute, so without this a self-closing element would
                // fall into the read loop and consume its siblings.
                reader.MoveToElement();
            }
            // A self-closing element has no children and no end tag, so reading on would run into
            // the next sibling.
            if (reader.IsEmptyElement) return true;
            while (reader.Read())
            {
                // Each child handler must leave the reader on its own child's end tag, or this
                // break would close the parent early.
                if (reader.NodeType == XmlNodeType.EndElement) break;
                // Text, whitespace and comment nodes between children are skipped.
                if (reader.NodeType != XmlNodeType.Element) continue;
                switch (reader.Name)
                {
                    case "xdr:cNvCxnSpPr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cNvCxnSpPr>(ref this.cNvCxnSpPr, reader);
                        break;
                    case "xdr:cNvPr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cNvPr>(ref this.cNvPr, reader);
                        break;
                    default:
                        this.AppendDefaultNodeList(reader, null);
                        break;
                }
            }
            return true;
        }
    }
    /// <summary>
    /// A connector shape. fPublished and macro are kept in their own attribute fields; every other
    /// attribute goes to LearnAttribute.
    /// </summary>
    class CT_cxnSp : XlsxBaseDrw
    {
        internal XlsxBaseAttr fPublished;
        internal XlsxBaseAttr macro;
        internal CT_nvCxnSpPr nvCxnSpPr;
        internal CT_spPr spPr;
        internal CT_style style;

        public CT_cxnSp() : base()
        {
            // Records the draw type as Connect; both constructors set it before doing anything
            // else.
            optionParam = XlsxDrawType.Connect;
        }
        public CT_cxnSp(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            // Set before SetParent and parsing, so the type is already known while children are
            // read.
            optionParam = XlsxDrawType.Connect;
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.nvCxnSpPr = null;
                    this.spPr = null;
                    this.style = null;
                }
            }
            base.Dispose(disposing);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            // Only fPublished and macro get typed fields; unmatched names are still learned, so no
            // attribute is skipped by this loop.
            if (reader.HasAttributes == true)
            {
                for (int attrIdx = reader.AttributeCount, i = 0; i < attrIdx; i++)
                {
                    reader.MoveToAttribute(i);
                    switch (reader.Name)
                    {
                        case "fPublished":
                            this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fPublished, reader);
                            break;
                        case "macro":
                            this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref macro, reader);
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
                    case "xdr:nvCxnSpPr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_nvCxnSpPr>(ref this.nvCxnSpPr, reader);
                        break;
                    case "xdr:spPr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_spPr>(ref this.spPr, reader);
                        break;
                    case "xdr:style":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_style>(ref this.style, reader);
                        break;
                    default:
                        this.AppendDefaultNodeList(reader, null);
                        break;
                }
            }
            return true;
        }
    }
}

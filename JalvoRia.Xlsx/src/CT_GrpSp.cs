/*
 * Reads three drawing containers from an XmlReader: a graphic frame, its non-visual properties,
 * and a group shape. CT_cNvGraphicFramePr keeps only learned attributes and default child nodes.
 * CT_nvGraphicFramePr picks out its cNvGraphicFramePr and cNvPr children. CT_graphicFrame keeps
 * its macro attribute and its graphic, non-visual and transform children. CT_grpSp holds its own
 * group properties in fields and hands frames, nested groups, pictures, shapes and connectors to
 * the array helper, so a group can contain further groups. Every parser follows the same order:
 * attributes, return to the element, stop on a self-closing tag, then read children until the end
 * tag.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// Has no typed fields: every attribute and child element is handed to the generic learning
    /// helpers.
    /// </summary>
    class CT_cNvGraphicFramePr : XlsxBase
    {
        public CT_cNvGraphicFramePr() : base() { }
        public CT_cNvGraphicFramePr(XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        /// <summary>
        /// Has nothing of its own to release, so the disposing branch is empty and the call only
        /// reaches the base class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                }
            }
            base.Dispose(disposing);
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
                // Returns the reader from the attribute list to the element so that the
                // IsEmptyElement test below sees the element itself.
                reader.MoveToElement();
            }
            if (reader.IsEmptyElement) return true;
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement) break;
                if (reader.NodeType != XmlNodeType.Element) continue;
                // Every child element, whatever its name, goes to AppendDefaultNodeList.
                this.AppendDefaultNodeList(reader, null);
            }
            return true;
        }
    }
    /// <summary>
    /// Non-visual properties of a graphic frame: a cNvGraphicFramePr child and a cNvPr child, each
    /// held in its own field.
    /// </summary>
    class CT_nvGraphicFramePr : XlsxBase
    {
        internal CT_cNvGraphicFramePr cNvGraphicFramePr;
        internal CT_cNvPr cNvPr;

        public CT_nvGraphicFramePr() : base() { }
        /// <summary>
        /// The parent is attached before parsing, so child nodes created while reading can reach
        /// this node.
        /// </summary>
        public CT_nvGraphicFramePr(XmlReader reader, XlsxBase parent) : base()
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
                    this.cNvGraphicFramePr = null;
                    this.cNvPr = null;
                }
            }
            base.Dispose(disposing);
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
                // The first end tag seen is this element's own, because each child handler
                // consumes its child up to that child's end tag.
                if (reader.NodeType == XmlNodeType.EndElement) break;
                if (reader.NodeType != XmlNodeType.Element) continue;
                switch (reader.Name)
                {
                    case "xdr:cNvGraphicFramePr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cNvGraphicFramePr>(ref this.cNvGraphicFramePr, reader);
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
    /// A graphic frame. Its children are matched by qualified name, so graphic is expected under
    /// the a prefix while the others use xdr; the same element under a different prefix falls to
    /// the default branch.
    /// </summary>
    class CT_graphicFrame : XlsxBaseDrw
    {
        internal XlsxBaseAttr macro;
        internal CT_graphic graphic;
        internal CT_nvGraphicFramePr nvGraphicFramePr;
        internal CT_xfrm xfrm;

        public CT_graphicFrame() : base()
        {
            // Records the draw type as GraphicFrame; both constructors set it before anything else
            // runs.
            optionParam = XlsxDrawType.GraphicFrame;
        }
        public CT_graphicFrame(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            optionParam = XlsxDrawType.GraphicFrame;
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.graphic = null;
                    this.nvGraphicFramePr = null;
                    this.xfrm = null;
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
                    // Only macro gets a typed field; every other attribute is passed to
                    // LearnAttribute.
                    switch (reader.Name)
                    {
                        case "macro":
                            this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref macro, reader);
                            break;
                        default:
                            this.LearnAttribute(reader.Name, reader.Value);
                            break;
                    }
                }
                // Returns to the element before the empty-element check, which would otherwise
                // test the last attribute.
                reader.MoveToElement();
            }
            if (reader.IsEmptyElement) return true;
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement) break;
                if (reader.NodeType != XmlNodeType.Element) continue;
                switch (reader.Name)
                {
                    case "a:graphic":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_graphic>(ref this.graphic, reader);
                        break;
                    case "xdr:nvGraphicFramePr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_nvGraphicFramePr>(ref this.nvGraphicFramePr, reader);
                        break;
                    case "xdr:xfrm":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_xfrm>(ref this.xfrm, reader);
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
    /// A group shape: its group and non-visual properties sit in fields, while its member drawing
    /// objects are read through the array helper.
    /// </summary>
    class CT_grpSp : XlsxBaseDrw
    {
        internal CT_grpSpPr grpSpPr;
        internal CT_nvGrpSpPr nvGrpSpPr;

        public CT_grpSp() : base()
        {
            // Records the draw type as Group.
            optionParam = XlsxDrawType.Group;
        }
        public CT_grpSp(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            // The draw type is set before the parent and the parse, matching the parameterless
            // constructor.
            optionParam = XlsxDrawType.Group;
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    this.grpSpPr = null;
                    this.nvGrpSpPr = null;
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
                    // A group has no typed attributes; all of them are learned generically.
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
                    case "xdr:grpSpPr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_grpSpPr>(ref this.grpSpPr, reader);
                        break;
                    case "xdr:nvGrpSpPr":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_nvGrpSpPr>(ref this.nvGrpSpPr, reader);
                        break;
                    // Member drawing objects may repeat, so each one is built through the array
                    // helper instead of being held in a field of this class.
                    case "xdr:graphicFrame":
                        GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_graphicFrame>(reader);
                        break;
                    // A nested group is handed to the array helper as another CT_grpSp, whose own
                    // GetElementData reads it, so groups can nest to any depth.
                    case "xdr:grpSp":
	                    GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_grpSp>(reader);
                        break;
                    case "xdr:pic":
	                    GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_pic>(reader);
                        break;
                    case "xdr:sp":
	                    GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_sp>(reader);
                        break;
                    case "xdr:cxnSp":
	                    GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_cxnSp>(reader);
                        break;
                    // Elements that are neither properties nor known drawing objects go to
                    // AppendDefaultNodeList.
                    default:
                        this.AppendDefaultNodeList(reader, null);
                        break;
                }
            }
            return true;
        }
    }
}

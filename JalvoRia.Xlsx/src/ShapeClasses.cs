/*
 * Turns DrawingML elements of a spreadsheet drawing part, such as shape and picture locks,
 * non-visual properties, preset geometry, transforms, stretch fills, picture references and
 * colors, into a tree of XlsxBase nodes. Each reader-based constructor links the node to its
 * parent with SetParent. It then calls GetElementData, which copies known attributes into
 * XlsxBaseAttr fields, passes unknown ones to LearnAttribute, and walks child elements, sending
 * known qualified names to typed child nodes and the rest to AppendDefaultNodeList. The Create
 * methods on CT_prstGeom, CT_xfrm and CT_stretch build a new child from an XlsxDrawValue, attach
 * it, register its attributes and call SetModify.
 */
using System;
using System.IO;

namespace JalvoRia.Xlsx
{
	////////////////////////////////////////////////////////////////////////
	#region CT_spLocks

	/// <summary>
	/// CT_spLocks : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_spLocks : XlsxBase
	{
        #region Fields
        /// <summary>
        /// Lock flags of an a:spLocks element. Each field starts as null and is only filled when
        /// GetElementData meets the attribute of the same name, so a null field means that
        /// attribute was not read from the XML.
        /// </summary>
        internal XlsxBaseAttr noAdjustHandles = null;
        internal XlsxBaseAttr noChangeArrowheads = null;
        internal XlsxBaseAttr noChangeAspect = null;
        internal XlsxBaseAttr noChangeShapeType = null;
        internal XlsxBaseAttr noEditPoints = null;
        internal XlsxBaseAttr noGrp = null;
        internal XlsxBaseAttr noMove = null;
        internal XlsxBaseAttr noResize = null;
        internal XlsxBaseAttr noRot = null;
        internal XlsxBaseAttr noSelect = null;
        internal XlsxBaseAttr noTextEdit = null;
        //-------------------------------------- Child Node --------------------------------------
        internal CT_ext ext = null;
        #endregion

        #region Constructor
        /// <summary>
        /// Builds an empty node in code. It has no parent and reads nothing until SetParent is
        /// called on it.
        /// </summary>
        public CT_spLocks()
            : base()
		{
		}
        /// <summary>
        /// Parsing constructor. The reader must sit on the a:spLocks start tag, because
        /// GetElementData takes the node name and the attributes from the current node.
        /// </summary>
        public CT_spLocks(System.Xml.XmlReader reader, XlsxBase parent)
        {
            // SetParent runs before GetElementData, so the parent link is already in place while
            // attributes and children are being stored on this node.
            SetParent(parent);
            // The bool result is not looked at; every GetElementData override in these classes
            // returns true on each path.
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Clears child references only on an explicit Dispose. base.Dispose is called whether or
        /// not this instance was already marked disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // When disposing is false, no managed reference is touched here; only the base
                // class runs.
                if (disposing)
                {
                    //---------------------------------- Child Node ----------------------------------
                    this.ext = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            // The element's name is recorded before any MoveToAttribute call, because once the
            // reader stands on an attribute, reader.Name returns the attribute's name instead.
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                // AttributeCount is read while the reader is still on the element; indexes 0 to
                // cnt minus 1 are then visited one by one with MoveToAttribute.
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    // reader.Name is the qualified name, so a match depends on the exact spelling
                    // including any prefix: noMove="1" lands in noMove, while a name not listed
                    // here falls through to the default branch.
                    switch (reader.Name)
                    {
                        case "noAdjustHandles": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noAdjustHandles, reader); break;
                        case "noChangeArrowheads": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noChangeArrowheads, reader); break;
                        case "noChangeAspect": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noChangeAspect, reader); break;
                        case "noChangeShapeType": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noChangeShapeType, reader); break;
                        case "noEditPoints": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noEditPoints, reader); break;
                        case "noGrp": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noGrp, reader); break;
                        case "noMove": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noMove, reader); break;
                        case "noResize": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noResize, reader); break;
                        case "noRot": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noRot, reader); break;
                        case "noSelect": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noSelect, reader); break;

                        case "noTextEdit": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noTextEdit, reader); break;
                        // Attributes with no field of their own are handed to LearnAttribute with
                        // their name and string value instead of being skipped.
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                // Returns the reader from the last attribute to the element itself. Without it,
                // IsEmptyElement would be asked of an attribute node and report false, and Read
                // would go on from the attribute.
                reader.MoveToElement();
            } // If there are attributes

            // A self-closing tag such as <a:spLocks noGrp="1"/> has no children and no end tag;
            // reading on would run into the parent's content, so the method stops with the reader
            // on this element.
            if (reader.IsEmptyElement)
            {
                return true;
            }

            // Each Read moves one node forward. Text, whitespace and comment nodes pass through
            // without effect, since only Element and EndElement nodes are acted on.
            while (reader.Read())
            {
                // The first end tag met is taken as this element's close. That holds only if each
                // child call below leaves the reader past the whole child element it was given.
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        // Child names are compared with the "a:" prefix written in, so the same
                        // element under another prefix goes to the default branch.
                        case "a:ext":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_ext>(ref ext, reader);
                            break;
                        default:
                            // Every other child element is given to AppendDefaultNodeList together
                            // with the reader, rather than being skipped.
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }
        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_cNvSpPr

	/// <summary>
	/// CT_cNvSpPr : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_cNvSpPr : XlsxBase
	{
        #region Fields
        /// <summary>
        /// txBox attribute of a:cNvSpPr; null until the attribute is read. The ext and spLocks
        /// fields below hold the typed children.
        /// </summary>
        internal XlsxBaseAttr txBox = null;
        //-------------------------------------- Child Node --------------------------------------
        internal CT_ext ext = null;
        internal CT_spLocks spLocks = null;
        #endregion

        #region Constructor
        public CT_cNvSpPr()
            : base()
		{
		}
        /// <summary>
        /// Expects the reader on the a:cNvSpPr start tag; the parent link is set before parsing
        /// starts.
        /// </summary>
        public CT_cNvSpPr(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    //---------------------------------- Child Node ----------------------------------
                    this.ext = null;
                    // Both typed child references are dropped together when disposing.
                    this.spLocks = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        // Only txBox has a field here; every other attribute of the element
                        // reaches LearnAttribute.
                        case "txBox": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref txBox, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        case "a:ext":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_ext>(ref ext, reader);
                            break;
                        // A nested a:spLocks is parsed into a CT_spLocks node held in the spLocks
                        // field, while a:ext goes to ext.
                        case "a:spLocks":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_spLocks>(ref spLocks, reader);
                            break;
                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }
        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_clientData

	/// <summary>
	/// CT_clientData : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_clientData : XlsxBaseDrw
	{
		#region Fields
        /// <summary>
        /// Two flag attributes of a client data element. This class derives from XlsxBaseDrw rather
        /// than XlsxBase.
        /// </summary>
        internal XlsxBaseAttr fLocksWithSheet = null;
        internal XlsxBaseAttr fPrintsWithSheet = null;
        #endregion

		#region Constructor
		/// <summary>
		/// No base call is written, so the parameterless XlsxBaseDrw constructor runs implicitly.
		/// </summary>
		public CT_clientData()
		{
		}
        public CT_clientData(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
		#endregion

		#region Member Access
		#endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            // Only attributes are read. There is no empty-element test and no child loop, so the
            // method returns with the reader on the element and any content inside it is not
            // consumed here.
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        case "fLocksWithSheet": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fLocksWithSheet, reader); break;
                        case "fPrintsWithSheet": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fPrintsWithSheet, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes
            return true;
        }
        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_gd

	/// <summary>
	/// CT_gd : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_gd : XlsxBase
	{
		#region Fields
        /// <summary>
        /// Name and formula of one guide inside an adjust value list. CreateAvLst fills them as,
        /// for example, name "adj1" and fmla "val 10000".
        /// </summary>
        internal XlsxBaseAttr fmla = null;
        internal XlsxBaseAttr name = null;
        #endregion

		#region Constructor
		public CT_gd()
            : base()
		{
		}
        public CT_gd(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
		#endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            // Attributes only: the reader ends on the a:gd element itself, and no child content is
            // read.
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        case "fmla": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fmla, reader); break;
                        case "name": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref name, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes
            return true;
        }
        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_avLst

	/// <summary>
	/// CT_avLst : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_avLst : XlsxBase
	{
        #region Constructor
        /// <summary>
        /// An adjust value list has no attribute fields; its content is a sequence of a:gd
        /// children.
        /// </summary>
        public CT_avLst()
            : base()
		{
		}
        public CT_avLst(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Nothing of its own needs clearing, so the disposing branch is empty and only the base
        /// class runs.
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
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            // Every attribute of the list goes to LearnAttribute, because no attribute has a field
            // here.
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    LearnAttribute(reader.Name, reader.Value);
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        // a:gd may occur any number of times, so each one is collected through
                        // GET_ELEMNTDATA_MACRO_CHILD_ARRAY instead of being stored in a single
                        // field.
                        case "a:gd":
                            GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_gd>(reader);
                            break;
                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }
        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_prstGeom

	/// <summary>
	/// CT_prstGeom : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_prstGeom : XlsxBase
	{
        #region Fields
        /// <summary>
        /// prst carries the preset geometry attribute; avLst holds the adjust value list child once
        /// parsed.
        /// </summary>
        internal XlsxBaseAttr prst = null;
        //-------------------------------------- Child Node --------------------------------------
        internal CT_avLst avLst = null;
        #endregion

        #region Constructor
        public CT_prstGeom()
            : base()
        {
        }
        /// <summary>
        /// Expects the reader on the a:prstGeom start tag.
        /// </summary>
        public CT_prstGeom(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    //---------------------------------- Child Node ----------------------------------
                    this.avLst = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        // Only prst is kept in a field; other attributes reach LearnAttribute.
                        case "prst": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref prst, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        // a:avLst is parsed into a CT_avLst node, which in turn collects its a:gd
                        // guides.
                        case "a:avLst":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_avLst>(ref avLst, reader);
                            break;
                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Builds a new adjust value list under this node from drawValue.YellowPoints, adds one
        /// a:gd guide per set slot, appends the list to this node's default node list and marks the
        /// node modified. tagName becomes the new list's node name through SetParent.
        /// </summary>
        internal CT_avLst CreateAvLst(string tagName, XlsxDrawValue drawValue)
        {

            CT_avLst avLst = new CT_avLst();
            avLst.SetParent(this, tagName);

            // Five slots are scanned, so YellowPoints must hold at least five entries. A slot
            // equal to Int32.MaxValue counts as unset and produces no guide.
            for (int i = 0; i < 5; ++i)
            {
                if (drawValue.YellowPoints[i] != Int32.MaxValue)
                {
                    //------------------------------------ gd ------------------------------------
                    CT_gd gd = new CT_gd();
                    // Both attribute objects exist before gd is attached to avLst; their values
                    // are filled in after the attach.
                    gd.name = new XlsxBaseAttr();
                    gd.fmla = new XlsxBaseAttr();
                    gd.SetParent(avLst, "a:gd");
                    avLst.AddChild(gd);

                    // A first value alone gets the bare name "adj". Trace: {25000, MaxValue,
                    // MaxValue, MaxValue, MaxValue} gives one guide, name "adj", fmla "val 25000".
                    // Only slot 1 is checked here, so {25000, MaxValue, 30000, MaxValue, MaxValue}
                    // also gives "adj", followed by "adj3" for slot 2.
                    if (i == 0 && drawValue.YellowPoints[1] == Int32.MaxValue)
                    {
                        gd.name.value = "adj";
                    }
                    else
                    {
                        // Otherwise the name is the one-based slot number: {10000, 20000,
                        // MaxValue, MaxValue, MaxValue} gives guides "adj1" and "adj2".
                        gd.name.value = string.Format("adj{0}", (i + 1).ToString());
                    }
                    // The formula is the text "val " followed by the slot's integer, so 20000
                    // becomes "val 20000".
                    gd.fmla.value = string.Format("val {0}", drawValue.YellowPoints[i].ToString());
                    //----------------------------- set variables --------------------------------
                    gd.LearnAttribute("name", null, gd.name);
                    gd.LearnAttribute("fmla", null, gd.fmla);
                }
            }

            // The list is appended even when every slot is Int32.MaxValue, in which case it has no
            // guide children.
            this.AppendDefaultNodeList(null, avLst);

            // SetModify flags this node as changed once the new child has been attached.
            SetModify();

            return avLst;
        }

        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_off

	/// <summary>
	/// CT_off : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_off : XlsxBase
	{
        #region Fields
        /// <summary>
        /// x and y of an a:off element; null until read from XML or set by CT_xfrm.CreateOff.
        /// </summary>
        internal XlsxBaseAttr x = null;
        internal XlsxBaseAttr y = null;
        #endregion

        #region Constructor
        public CT_off()
            : base()
		{
		}
        public CT_off(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            // Attributes only: no child loop runs, so the reader is left on the a:off element.
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        case "x": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref x, reader); break;
                        case "y": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref y, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes
            return true;
        }
        #endregion
    }

	#endregion

	////////////////////////////////////////////////////////////////////////
    #region CT_xfrm

	/// <summary>
	/// CT_xfrm : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_xfrm : XlsxBase
	{
        #region Fields
        /// <summary>
        /// Flip and rotation attributes of a:xfrm, followed by the ext and off child nodes.
        /// </summary>
        internal XlsxBaseAttr flipH = null;
        internal XlsxBaseAttr flipV = null;
        internal XlsxBaseAttr rot = null;
        //-------------------------------------- Child Node --------------------------------------
        internal CT_ext ext = null;
        internal CT_off off = null;
        #endregion

        #region Constructor
        public CT_xfrm()
            : base()
		{
		}
        public CT_xfrm(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    //---------------------------------- Child Node ----------------------------------
                    this.ext = null;
                    this.off = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        // flipH, flipV and rot each get a field; every other attribute reaches
                        // LearnAttribute.
                        case "flipH": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref flipH, reader); break;
                        case "flipV": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref flipV, reader); break;
                        case "rot": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rot, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        case "a:ext":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_ext>(ref ext, reader);
                            break;

                        // a:off is parsed into the off field just as a:ext is into ext; the order
                        // of the two in the XML does not matter to this switch.
                        case "a:off":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_off>(ref off, reader);
                            break;

                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Builds a new offset child under this transform and returns it. The node is appended to
        /// the default node list before its x and y values are filled; x and y become the text of
        /// drawValue.off_x and off_y, so an off_x of 1000 gives x "1000".
        /// </summary>
        internal CT_off CreateOff(string tagName, XlsxDrawValue drawValue)
        {
            CT_off off = new CT_off();

            off.x = new XlsxBaseAttr();
            off.y = new XlsxBaseAttr();

            off.SetParent(this, tagName);
            AppendDefaultNodeList(null, off);

            off.x.value = drawValue.off_x.ToString();
            off.y.value = drawValue.off_y.ToString();

            off.LearnAttribute("x", null, off.x);
            off.LearnAttribute("y", null, off.y);

            // SetModify is called after both attributes are registered, marking this transform as
            // changed.
            SetModify();
            return off;
        }

        /// <summary>
        /// Same steps as CreateOff for the extent child: cx and cy become the text of
        /// drawValue.ext_cx and ext_cy, registered in the order cx then cy, and this node is marked
        /// modified.
        /// </summary>
        internal CT_ext CreateExt(string tagName, XlsxDrawValue drawValue)
        {
            CT_ext ext = new CT_ext();

            ext.cx = new XlsxBaseAttr();
            ext.cy = new XlsxBaseAttr();

            ext.SetParent(this, tagName);
            AppendDefaultNodeList(null, ext);

            ext.cx.value = drawValue.ext_cx.ToString();
            ext.cy.value = drawValue.ext_cy.ToString();

            ext.LearnAttribute("cx", null, ext.cx);
            ext.LearnAttribute("cy", null, ext.cy);

            SetModify();
            return ext;

        }
        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_COMMON_has_rect_only

	/// <summary>
	/// CT_COMMON_has_rect_only : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_COMMON_has_rect_only : XlsxBase
	{
        #region Fields
        /// <summary>
        /// Bottom, left, right and top attributes of a rectangle element such as a:fillRect; each
        /// stays null unless read.
        /// </summary>
        internal XlsxBaseAttr b = null;
        internal XlsxBaseAttr l = null;
        internal XlsxBaseAttr r = null;
        internal XlsxBaseAttr t = null;
        #endregion

        #region Constructor
        public CT_COMMON_has_rect_only()
            : base()
        {
        }
        public CT_COMMON_has_rect_only(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            // Attributes only: the reader is left on the element, and no child content is
            // consumed.
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        case "b": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref b, reader); break;
                        case "l": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref l, reader); break;
                        case "r": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r, reader); break;
                        case "t": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref t, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes
            return true;
        }
        #endregion
    }
    #endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_stretch

	/// <summary>
	/// CT_stretch : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_stretch : XlsxBase
	{
        #region Fields
        //-------------------------------------- Child Node --------------------------------------
        internal CT_COMMON_has_rect_only fillRect = null;
        #endregion

        #region Constructor
        /// <summary>
        /// A stretch element holds at most the one typed child fillRect in a field.
        /// </summary>
        public CT_stretch()
            : base()
		{
		}
        public CT_stretch(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    //---------------------------------- Child Node ----------------------------------
                    this.fillRect = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    // All attributes of the stretch element go to LearnAttribute, since none has a
                    // field.
                    LearnAttribute(reader.Name, reader.Value);
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        // a:fillRect is parsed as a CT_COMMON_has_rect_only node.
                        case "a:fillRect":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_rect_only>(ref fillRect, reader);
                            break;
                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Creates an empty fillRect under this node, appends it to the default node list and marks
        /// the node modified. The new node gets none of b, l, r or t, so it is written with no edge
        /// attributes unless the caller sets them.
        /// </summary>
        internal CT_COMMON_has_rect_only CreateFillRect(string tagName, XlsxDrawValue drawValue)
        {

            CT_COMMON_has_rect_only fillRect = new CT_COMMON_has_rect_only();

            fillRect.SetParent(this, tagName);
            AppendDefaultNodeList(null, fillRect);

            SetModify();
            return fillRect;

        }

        #endregion
    }

	#endregion

	////////////////////////////////////////////////////////////////////////
    #region CT_blip

	/// <summary>
	/// CT_blip : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_blip : XlsxBase
	{
        #region Fields
        /// <summary>
        /// Picture reference attributes. r_embed and r_link hold the relationship references read
        /// from XML; m_xmlns_r is not filled by GetElementData.
        /// </summary>
        internal XlsxBaseAttr cstate = null;
        internal XlsxBaseAttr r_embed = null;
        internal XlsxBaseAttr r_link = null;
        internal XlsxBaseAttr m_xmlns_r = null;
        #endregion

        #region Constructor
        public CT_blip()
            : base()
        {
        }
        public CT_blip(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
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
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
			this.SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				int cnt = reader.AttributeCount;
				for (int index = 0; index < cnt; index++)
				{
					reader.MoveToAttribute(index);
					switch (reader.Name)
					{
                        case "cstate": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref cstate, reader); break;
                        // Both "r:embed" and the unprefixed "embed" are passed to the same r_embed
                        // field, so either spelling is found in one place.
                        case "r:embed": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r_embed, reader); break;
                        case "r:link": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r_link, reader); break;

                        case "embed": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r_embed, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
					}
				}
				reader.MoveToElement();
			} // If there are attributes

			if (reader.IsEmptyElement)
			{
                return true;
            }

			while (reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
                    // No child of a:blip has a typed field, so every child element goes to
                    // AppendDefaultNodeList.
                    this.AppendDefaultNodeList(reader);
				}
			}
			return true;
		}
        #endregion
    }

	#endregion

    ////////////////////////////////////////////////////////////////////////
	#region CT_picLocks

	/// <summary>
	/// CT_picLocks : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_picLocks : XlsxBase
	{
        #region Fields
        /// <summary>
        /// Lock flags of a:picLocks. Compared with CT_spLocks, noCrop is present here and
        /// noTextEdit is not.
        /// </summary>
        internal XlsxBaseAttr noAdjustHandles = null;
        internal XlsxBaseAttr noChangeArrowheads = null;
        internal XlsxBaseAttr noChangeAspect = null;
        internal XlsxBaseAttr noChangeShapeType = null;
        internal XlsxBaseAttr noCrop = null;
        internal XlsxBaseAttr noEditPoints = null;
        internal XlsxBaseAttr noGrp = null;
        internal XlsxBaseAttr noMove = null;
        internal XlsxBaseAttr noResize = null;
        internal XlsxBaseAttr noSelect = null;
        internal XlsxBaseAttr noRot = null;
        #endregion

        #region Constructor
        public CT_picLocks()
            : base()
		{
		}
        public CT_picLocks(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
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
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        // Each listed flag goes to its own field; any other attribute reaches
                        // LearnAttribute.
                        case "noAdjustHandles": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noAdjustHandles, reader); break;
                        case "noChangeArrowheads": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noChangeArrowheads, reader); break;
                        case "noChangeAspect": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noChangeAspect, reader); break;
                        case "noChangeShapeType": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noChangeShapeType, reader); break;
                        case "noCrop": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noCrop, reader); break;
                        case "noEditPoints": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noEditPoints, reader); break;
                        case "noGrp": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noGrp, reader); break;
                        case "noMove": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noMove, reader); break;
                        case "noResize": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noResize, reader); break;
                        case "noRot": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noRot, reader); break;
                        case "noSelect": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref noSelect, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    // Every child element is handed to AppendDefaultNodeList, since no child has a
                    // typed field.
                    this.AppendDefaultNodeList(reader);
                }
            }
            return true;
        }
        #endregion
    }

	#endregion

	////////////////////////////////////////////////////////////////////////
    #region CT_cNvPr

	/// <summary>
	/// CT_cNvPr : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_cNvPr : XlsxBase
	{
        #region Fields
        /// <summary>
        /// id, name, descr and hidden of a non-visual properties element, plus ext and extLst child
        /// fields.
        /// </summary>
        internal XlsxBaseAttr descr = null;
        internal XlsxBaseAttr hidden = null;
        internal XlsxBaseAttr id = null;
        internal XlsxBaseAttr name = null;
        //-------------------------------------- Child Node --------------------------------------
        internal CT_ext ext = null;
        internal CT_extLst extLst = null;
        #endregion

        #region Constructor
        public CT_cNvPr()
            : base()
		{
		}
        public CT_cNvPr(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    //---------------------------------- Child Node ----------------------------------
                    this.ext = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        // The four mapped attributes can appear in any order; each case matches
                        // one name.
                        case "id": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref id, reader); break;
                        case "name": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref name, reader); break;
                        case "descr": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref descr, reader); break;
                        case "hidden": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref hidden, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        // Only a:extLst is mapped to a typed child. An a:ext child reaches the
                        // default branch, so the ext field is not filled by this parser.
                        case "a:extLst":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_extLst>(ref extLst, reader);
                            break;
                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }
        #endregion
    }

	#endregion

	////////////////////////////////////////////////////////////////////////
    #region CT_nvGrpSpPr

	/// <summary>
	/// CT_nvGrpSpPr : ECMA - 376 Office Open XML File Formats
	/// </summary>
	internal class CT_nvGrpSpPr : XlsxBase
	{
        #region Fields
        //-------------------------------------- Child Node --------------------------------------
        internal CT_cNvPr cNvPr = null;
        #endregion

        #region Constructor
        public CT_nvGrpSpPr()
            : base()
		{
		}
        /// <summary>
        /// Expects the reader on the group's non-visual properties start tag.
        /// </summary>
        public CT_nvGrpSpPr(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    //---------------------------------- Child Node ----------------------------------
                    this.cNvPr = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    // All attributes are passed to LearnAttribute, as no attribute has a field
                    // here.
                    LearnAttribute(reader.Name, reader.Value);
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        // This child is matched with the "xdr:" prefix rather than the "a:" prefix
                        // used by the other classes here.
                        case "xdr:cNvPr":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cNvPr>(ref cNvPr, reader);
                            break;
                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }
        #endregion
    }

	#endregion

	////////////////////////////////////////////////////////////////////////
	#region CT_scrgbClr

	/// <summary>
	/// CT_scrgbClr : ECMA Chart
	/// </summary>
	internal class CT_scrgbClr : XlsxBase
	{
        #region Constructor

        public CT_scrgbClr()
            : base()
        {
        }
        public CT_scrgbClr(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Fields

        /// <summary>
        /// r, g and b components of an a:scrgbClr color; alpha holds an a:alpha child parsed as
        /// CT_shade.
        /// </summary>
        internal XlsxBaseAttr b = null;
        internal XlsxBaseAttr g = null;
        internal XlsxBaseAttr r = null;
        // child
        internal CT_shade alpha = null;
        #endregion

        #region Dispose

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    // The alpha child reference is dropped only when disposing is true.
                    this.alpha = null;
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Member Access
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        // The three color components each get a field; other attributes reach
                        // LearnAttribute.
                        case "b": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref b, reader); break;
                        case "g": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref g, reader); break;
                        case "r": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes

            if (reader.IsEmptyElement)
            {
                return true;
            }

            while (reader.Read())
            {
                if (reader.NodeType == System.Xml.XmlNodeType.EndElement) { break; }
                if (reader.NodeType == System.Xml.XmlNodeType.Element)
                {
                    switch (reader.Name)
                    {
                        // a:alpha is read with the CT_shade type; other children such as further
                        // color modifiers go to AppendDefaultNodeList.
                        case "a:alpha":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_shade>(ref alpha, reader);
                            break;
                        default:
                            this.AppendDefaultNodeList(reader);
                            break;
                    }
                }
            }
            return true;
        }
        #endregion
    }

	#endregion

	////////////////////////////////////////////////////////////////////////
	#region CT_lin

	/// <summary>
	/// CT_lin : ECMA Chart
	/// </summary>
	internal class CT_lin : XlsxBase
	{
        #region Constructor

        public CT_lin()
            : base()
        {
        }
        public CT_lin(System.Xml.XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);
            this.GetElementData(reader);
        }
        #endregion

        #region Fields

        /// <summary>
        /// ang and scaled of a linear gradient element; null until read.
        /// </summary>
        internal XlsxBaseAttr ang = null;
        internal XlsxBaseAttr scaled = null;
        #endregion

        #region Information Access
        /// <summary>
        /// Setting element data
        /// </summary>
        internal override bool GetElementData(System.Xml.XmlReader reader)
        {
            // Attributes only: the reader is left on the a:lin element, and no child content is
            // consumed.
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int cnt = reader.AttributeCount;
                for (int index = 0; index < cnt; index++)
                {
                    reader.MoveToAttribute(index);
                    switch (reader.Name)
                    {
                        case "ang": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref ang, reader); break;
                        case "scaled": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref scaled, reader); break;
                        default: LearnAttribute(reader.Name, reader.Value); break;
                    }
                }
                reader.MoveToElement();
            } // If there are attributes
            return true;
        }
        #endregion
    }

	#endregion
}

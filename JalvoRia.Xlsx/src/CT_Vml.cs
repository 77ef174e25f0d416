/*
 * Reads a VML drawing part into a tree and, while reading, tracks the highest numbers already used
 * in it. CT_xml is the root. Its o:shapelayout child leads to CT_idmap, which parses the data
 * attribute and raises the root's vmlDataNo. Each v:shape becomes a CT_shape, which raises the
 * root's maxVmlId from the digits after "_s" in its id and o:spid. These updates reach the root
 * through parent links, so every constructor here runs SetParent before GetElementData. Text
 * boxes, their div elements and client data under a shape go through the array helper.
 * SetElementData writes the tree back through the base class.
 */
using System;
using System.Xml;

namespace JalvoRia.Xlsx
{
    class CT_xml : XlsxBase
    {
        /// <summary>
        /// The largest number found in any o:idmap data attribute. It starts at 0, so only positive
        /// numbers raise it.
        /// </summary>
        internal int vmlDataNo;
        /// <summary>
        /// The largest numeric suffix after "_s" in any shape id or o:spid. It starts at 0, like
        /// vmlDataNo.
        /// </summary>
        internal int maxVmlId;
        internal CT_shapelayout shapelayout;
        internal CT_shapetype shapetype;
        internal CT_shape shape;

        public CT_xml() : base() { }
        /// <summary>
        /// parent defaults to null because this node is the root of the VML part.
        /// </summary>
        public CT_xml(System.Xml.XmlReader reader, XlsxBase parent = null) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes == true)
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
                    case "o:shapelayout":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_shapelayout>(ref this.shapelayout, reader);
                        break;
                    // CT_shape reaches this root through its parent field, so this root must be
                    // the shape's direct parent.
                    case "v:shape":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_shape>(ref this.shape, reader);
                        break;
                    // Other elements, v:shapetype among them, go to the default list, so the
                    // shapetype field is not set by this parse.
                    default:
                        this.AppendDefaultNodeList(reader, null);
                        break;
                }
            }
            return true;
        }
        /// <summary>
        /// Writes the tree through the base class's SetDefaultElementDataOnMemory; CT_wsDr uses
        /// SetDefaultElementData instead.
        /// </summary>
        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            return SetDefaultElementDataOnMemory(entry, xml, namespaceURI);
        }
    }
    /// <summary>
    /// Sits between the root and CT_idmap. The idmap's grandparent lookup depends on this level
    /// being present.
    /// </summary>
    class CT_shapelayout : XlsxBase
    {
        internal CT_idmap idmap;
        public CT_shapelayout() : base() { }
        public CT_shapelayout(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes == true)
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
                    case "o:idmap":
                        this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_idmap>(ref this.idmap, reader);
                        break;
                    default:
                        this.AppendDefaultNodeList(reader, null);
                        break;
                }
            }
            return true;
        }
    }
    class CT_idmap : XlsxBase
    {
        internal XlsxBaseAttr data;

        public CT_idmap() : base() { }
        public CT_idmap(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        /// <summary>
        /// Reads attributes only and returns with the reader on the element itself; no child
        /// elements are read here.
        /// </summary>
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes == true)
            {
                int vmlNo;
				string vmlWord;
				int idx;

                for (int attrIdx = reader.AttributeCount, i = 0; i < attrIdx; i++)
                {
                    reader.MoveToAttribute(i);
                    switch (reader.Name)
                    {
                        // The data value may be a single number or a comma-separated list, and the
                        // number after the last comma is used. For example, "1,5" gives 5 and "3"
                        // gives 3. int.Parse throws if that part is not an integer.
                        case "data":
                            this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.data, reader);
                            vmlWord = data.value;
							idx = vmlWord.LastIndexOf(",");
							if (idx >= 0) {
								vmlNo = int.Parse(vmlWord.Substring(idx + 1));
							} else {
	                            vmlNo = int.Parse(this.data.value);
							}

                            // Casts the grandparent (shapelayout's parent) to CT_xml and raises
                            // its vmlDataNo only when vmlNo is larger, so the root ends with the
                            // highest value seen.
                            if (((CT_xml)parent.parent).vmlDataNo < vmlNo)
                            {
                                ((CT_xml)parent.parent).vmlDataNo = vmlNo;
                            }

                            break;
                        default:
                            this.LearnAttribute(reader.Name, reader.Value);
                            break;
                    }
                }
                reader.MoveToElement();
            }
            return true;
        }
    }
    /// <summary>
    /// Has no typed fields: every attribute and child element is kept generically.
    /// </summary>
    class CT_shapetype : XlsxBase
    {
        public CT_shapetype() : base() { }
        public CT_shapetype(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes == true)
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
                this.AppendDefaultNodeList(reader, null);
            }
            return true;
        }
    }
    /// <summary>
    /// A VML shape. Its id and o:spid are kept in fields, and both feed the root's maxVmlId while
    /// being read.
    /// </summary>
    class CT_shape : XlsxBase
    {
        internal XlsxBaseAttr id;
        internal XlsxBaseAttr spid;

        public CT_shape() : base() { }
        public CT_shape(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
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
                        // Takes the text after the first "_s" in the id. For "shape_s12", IndexOf
                        // gives 5, so the substring starts at 7 and yields "12". If "_s" is
                        // absent, IndexOf gives -1 and only the first character is dropped.
                        case "id":
                            this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.id, reader);
							string vml = id.value.Substring(id.value.IndexOf("_s", 0) + 2);
							int ivml;
							// A suffix that fails TryParse leaves maxVmlId unchanged. A larger
							// number is written to the direct parent, which must be the CT_xml
							// root.
							if (int.TryParse(vml, out ivml) == true) {
								if (((CT_xml)parent).maxVmlId < ivml) {
	                            	((CT_xml)parent).maxVmlId = ivml;
                            }
							}
                            break;
                        // o:spid is handled the same way as id, so both attributes feed one shared
                        // maximum.
                        case "o:spid":
                            this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.spid, reader);
							string vml2 = spid.value.Substring(spid.value.IndexOf("_s", 0) + 2);
							int ivml2;
							if (int.TryParse(vml2, out ivml2) == true) {
								if (((CT_xml)parent).maxVmlId < ivml2) {
	                            	((CT_xml)parent).maxVmlId = ivml2;
                            }
							}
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
                    // A shape may hold text boxes, each read through the array helper.
                    case "v:textbox":
                        this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_textbox>(reader);
                        break;
                    // VML client data is read by CT_clientDataVml, a class separate from the
                    // drawing part's CT_clientData.
                    case "x:ClientData":
                        this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_clientDataVml>(reader);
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
    /// Only div children get a typed node; they are matched by the bare name "div", with no prefix.
    /// </summary>
    class CT_textbox : XlsxBase
    {
        public CT_textbox() : base() { }
        public CT_textbox(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes == true)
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
                    case "div":
                        this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_div>(reader);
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
    /// Keeps every attribute and child element generically.
    /// </summary>
    class CT_div : XlsxBase
    {
        public CT_div() : base() { }
        public CT_div(System.Xml.XmlReader reader, XlsxBase parent) : base()
        {
            this.SetParent(parent);
            this.GetElementData(reader);
        }
        internal override bool GetElementData(XmlReader reader)
        {
            this.SetOriginalNodeName(reader);
            if (reader.HasAttributes == true)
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
                // The first end tag seen closes this div.
                if (reader.NodeType == XmlNodeType.EndElement) break;
                if (reader.NodeType != XmlNodeType.Element) continue;
                // Text directly inside a div is passed over by the NodeType check above; only
                // child elements reach AppendDefaultNodeList.
                this.AppendDefaultNodeList(reader, null);
            }
            return true;
        }
    }
}

/*
 * Reads one shared-string item. The t and phoneticPr children go into fields. Each r and rPh child
 * is built as CT_r or CT_rPh, appended with its nodeValue cleared and recorded in deleteTable, and
 * any other child is kept generically. After parsing, an item that holds only a plain t and a
 * phoneticPr with just a fontId is collapsed into vMode, vValue and vParam, and its child nodes
 * are dropped. CreateValue and CreatePhoneticPr build those two children for new items, as
 * CT_sst.SearchStringNo does when it adds a string.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System.Xml;

    internal class CT_si : XlsxBase
    {
        internal CT_t t;
        internal CT_phoneticPr phoneticPr;
        /// <summary>
        /// Created on the first r or rPh child. CT_sst.SearchStringNo looks in it for an r node to
        /// mark a string as rich text.
        /// </summary>
        internal XlsxDeleteTable deleteTable;
        /// <summary>
        /// Stays -1 until CT_sst.SearchStringNo adds the item and sets it to its child position.
        /// </summary>
        internal int orgTblNo = -1;
        /// <summary>
        /// 0 means the item was not collapsed; 1 means it was collapsed from a t with no
        /// attributes; 2 means it was collapsed from a t with xml:space="preserve".
        /// </summary>
        internal byte vMode;
        internal string vValue;
        /// <summary>
        /// The fontId of a collapsed item; it is 0 when the text does not parse, since int.TryParse
        /// writes 0 on failure.
        /// </summary>
        internal int vParam;

        public CT_si()
        {
        }

        public CT_si(XmlReader reader, XlsxBase parent)
        {
            this.SetParent(parent, null);
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed && disposing)
            {
                this.phoneticPr = null;
                this.t = null;
                if (this.deleteTable != null)
                {
                    this.deleteTable.Dispose();
                }
                this.deleteTable = null;
            }
            base.Dispose(disposing);
        }

        internal override bool GetElementData(XmlReader reader)
        {
            base.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int attributeCount = reader.AttributeCount;
                for (int i = 0; i < attributeCount; i++)
                {
                    reader.MoveToAttribute(i);
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                reader.MoveToElement();
            }
            if (reader.IsEmptyElement)
            {
                return true;
            }
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement)
                {
                    break;
                }
                if (reader.NodeType == XmlNodeType.Element)
                {
                    string name = reader.Name;
                    if (name != null)
                    {
                        if (name == "t")
                        {
                            base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_t>(ref this.t, reader);
                            continue;
                        }
                        if (name == "phoneticPr")
                        {
                            base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_phoneticPr>(ref this.phoneticPr, reader);
                            continue;
                        }
                    }
                    // Reached for r, rPh and every other child element that is not t or
                    // phoneticPr.
                    if (string.Compare(reader.Name, "r") == 0)
                    {
                        if (this.deleteTable == null)
                        {
                            this.deleteTable = new XlsxDeleteTable();
                        }
                        // The run is read from the reader by its constructor, appended to the
                        // child list, has its text cleared, and is recorded in deleteTable.
                        CT_r newNode = new CT_r(reader, this);
                        base.AppendDefaultNodeList(reader, newNode, -1, false);
                        newNode.nodeValue = string.Empty;
                        this.deleteTable.Add(newNode);
                    }
                    else if (string.Compare(reader.Name, "rPh") == 0)
                    {
                        if (this.deleteTable == null)
                        {
                            this.deleteTable = new XlsxDeleteTable();
                        }
                        CT_rPh ph = new CT_rPh(reader, this);
                        base.AppendDefaultNodeList(reader, ph, -1, false);
                        ph.nodeValue = string.Empty;
                        this.deleteTable.Add(ph);
                    }
                    else
                    {
                        base.AppendDefaultNodeList(reader, null, -1, false);
                    }
                }
            }
            // Collapse is tried only when the child list holds exactly two nodes and both t and
            // phoneticPr were read. Each check below returns early and leaves the item as parsed.
            if (this.childNodeList.Count == 2)
            {
                if ((this.t != null) && (this.phoneticPr != null))
                {
                    if (this.phoneticPr.childNodeList.Count != 0)
                    {
                        return true;
                    }
                    if (this.phoneticPr.attributeList.Count != 1)
                    {
                        return true;
                    }
                    if (!XlsxBaseAttr.IsValid(this.phoneticPr.fontId))
                    {
                        return true;
                    }
                    if (this.phoneticPr.fontId.value.Length < 1)
                    {
                        return true;
                    }
                    // t may have at most one attribute, and that one must be exactly
                    // xml:space="preserve".
                    int count = this.t.attributeList.Count;
                    if (count > 1)
                    {
                        return true;
                    }
                    if (count == 1)
                    {
                        XlsxBaseAttr attr = this.t.attributeList[0];
                        if ((attr.name == null) || (attr.value == null))
                        {
                            return true;
                        }
                        if (string.Compare(attr.name, "xml:space") != 0)
                        {
                            return true;
                        }
                        if (string.Compare(attr.value, "preserve") != 0)
                        {
                            return true;
                        }
                        this.vMode = 2;
                    }
                    else
                    {
                        this.vMode = 1;
                    }
                    // Example: <si><t>abc</t><phoneticPr fontId="1"/></si> gives vMode 1, vValue
                    // "abc" and vParam 1, and leaves t, phoneticPr and the child list empty. Code
                    // that reads the item must therefore check vMode before t.
                    this.vValue = this.t.nodeValue;
                    int.TryParse(this.phoneticPr.fontId.value, out this.vParam);
                    this.childNodeList.Clear();
                    this.t = null;
                    this.phoneticPr = null;
                }
            }
            return true;
        }

        /// <summary>
        /// The new t is always stored in the field. Only when appendDefaultList is true is it also
        /// added to the child list and the item marked modified.
        /// </summary>
        internal CT_t CreateValue(bool appendDefaultList)
        {
            CT_t node = new CT_t();
            node.SetParent(this, "t");
            this.t = node;
            if (appendDefaultList)
            {
                base.AppendDefaultNodeList(null, node, -1, false);
                base.SetModify();
            }
            return node;
        }

        /// <summary>
        /// The fontId attribute object is registered with LearnAttribute with no value yet; the
        /// caller sets fontId.value afterwards, as CT_sst does.
        /// </summary>
        internal CT_phoneticPr CreatePhoneticPr()
        {
            CT_phoneticPr node = new CT_phoneticPr();
            node.fontId = new XlsxBaseAttr();
            node.SetParent(this, "phoneticPr");
            this.phoneticPr = node;
            base.AppendDefaultNodeList(null, node, -1, false);
            node.LearnAttribute("fontId", null, node.fontId, false, -1);
            base.SetModify();
            return node;
        }
    }
}

/*
 * Parses SpreadsheetML workbook and style elements from an XmlReader into XlsxBase subclasses, and
 * holds plain value classes for borders, fonts and fills. Each element class follows one pattern.
 * A constructor taking a reader sets the parent and parses at once. Known attributes go into typed
 * XlsxBaseAttr fields and other attributes go to LearnAttribute. Child elements either fill a
 * typed field, join the main child list, or fall through to AppendDefaultNodeList. After parsing,
 * some classes derive values (the highest sheetId, a ColorDefine, a BorderDefine), and
 * CT_color.KeyToTag writes a ColorDefine back into attributes.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace JalvoRia.Xlsx
{
/// <summary>
/// One sheet entry of the workbook's sheet list; besides the raw attributes it keeps sheetId as an
/// int once parsing is done.
/// </summary>
class CT_sheet : XlsxBase {
    internal XlsxBaseAttr name = null;//,required>
    internal XlsxBaseAttr sheetId = null;//,required>
    internal XlsxBaseAttr state = null;//="visible">
    internal XlsxBaseAttr type = null;
    internal XlsxBaseAttr r_id = null;//,required>

    /// <summary>
    /// Parsed form of sheetId, set at the end of GetElementData; for example sheetId="4" gives 4,
    /// and an empty value leaves -1.
    /// </summary>
    internal int internalSheetId = -1;
    public CT_sheet() {
    }
    /// <summary>
    /// Sets the parent before parsing; the reader must already be positioned on the sheet element,
    /// as with every reader constructor in this file.
    /// </summary>
    public CT_sheet(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);

        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                // Attributes are matched by their qualified name, so the relationship id is
                // recognised only when written with the exact prefix r:id; anything unmatched is
                // kept through LearnAttribute.
                switch (reader.Name) {
                    case "name":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref name, reader);
                        break;
                    case "sheetId":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sheetId, reader);
                        break;
                    case "state":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref state, reader);
                        break;
                    case "type":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref type, reader);
                        break;
                    case "r:id":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r_id, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }
        // Converted only after the whole attribute loop, so the position of sheetId among the
        // attributes does not matter; a non-empty value goes through int.Parse.
        internalSheetId = string.IsNullOrEmpty(sheetId.value) ? -1 : int.Parse(sheetId.value);

        return true;
    }
}
/// <summary>
/// Container for the sheet entries: each sheet child becomes an entry of the main child list, and
/// maxSheetId is recomputed at the end of every parse.
/// </summary>
class CT_sheets : XlsxBase {
    public CT_sheets() {
    }
    public CT_sheets(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }
    /// <summary>
    /// Highest sheetId among the parsed children, or 0 when there are none.
    /// </summary>
    internal int maxSheetId = 0;
    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);
        //Empty?
        if (reader.IsEmptyElement) { return true; }
        // The loop stops at the first EndElement, which is this element's own closing tag only if
        // each child handler leaves the reader past its child's end tag.
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) break;
            if (reader.NodeType == XmlNodeType.Element) {
                switch (reader.Name) {
                    case "sheet":
                        // Each sheet is appended to the main child list, which the code below and
                        // SelectId read back as CT_sheet.
                        GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_sheet>(reader);
                        break;
                    default:
                        AppendDefaultNodeList(reader);
                        break;
                };
            }
        }

        // Reset before scanning so a repeated parse does not keep an old maximum; ids that fail
        // TryParse count as 0, and for ids 1, 3 and 2 the result is 3.
        maxSheetId = 0;
        foreach (CT_sheet child in mainNodeList) {
            int childSheetId = 0;
            int.TryParse(child.sheetId.value, out childSheetId);
            if (maxSheetId < childSheetId) maxSheetId = childSheetId;
        }
        return true;
    }
    /// <summary>
    /// Builds a sheet with all five attributes present and set to empty strings, registered through
    /// LearnAttribute in the order name, sheetId, state, type, r:id. The append to the list is
    /// optional, but the container is marked modified either way. The caller fills in the values
    /// afterwards.
    /// </summary>
    internal CT_sheet CreateSheet(bool appendList) {
        CT_sheet child = new CT_sheet();
        child.sheetId = new XlsxBaseAttr();
        child.name = new XlsxBaseAttr();
        child.state = new XlsxBaseAttr();
        child.type = new XlsxBaseAttr();
        child.r_id = new XlsxBaseAttr();

        // No reader supplies a node name here, so the name sheet is passed explicitly with the
        // parent.
        child.SetParent(this, "sheet");

        child.sheetId.value = string.Empty;
        child.name.value = string.Empty;
        child.state.value = string.Empty;
        child.type.value = string.Empty;
        child.r_id.value = string.Empty;

        child.LearnAttribute("name", null, child.name);
        child.LearnAttribute("sheetId", null, child.sheetId);
        child.LearnAttribute("state", null, child.state);
        child.LearnAttribute("type", null, child.type);
        child.LearnAttribute("r:id", null, child.r_id);

        if (appendList) { AddChild(child); }

        SetModify();
        return child;
    }
    /// <summary>
    /// Linear search of the main child list for the first sheet whose r:id equals Id under
    /// string.Compare, which is case-sensitive. On a match, index receives its position. Otherwise
    /// null is returned and index keeps whatever the caller passed in.
    /// </summary>
    internal CT_sheet SelectId(string Id, ref int index) {
        int n = GetMainChildCount();
        for (int i = 0; i < n; i++) {
            CT_sheet child = (CT_sheet)mainNodeList[i];
            // Null entries, entries without a valid r:id and entries with a null value are skipped
            // rather than ending the search.
            if (child == null) continue;
            if (!XlsxBaseAttr.IsValid(child.r_id)) continue;
            if (child.r_id.value == null) continue;
            if (string.Compare(child.r_id.value, Id) != 0) continue;
            index = i;
            return child;
        };
        return null;
    }
}

//workbook.xml
class CT_workbook : XlsxBase {
    internal XlsxBaseAttr name = null;//-
    internal XlsxBaseAttr conformance = null;//-
    //fileVersion
    internal CT_fileVersion fileVersion = null;
    //workbookPr _  - -
    internal CT_workbookPr workbookPr = null;
    //bookViews?-
    internal CT_bookViews bookViews = null;
    //sheets-
    internal CT_sheets sheets = null;
    //definedNames?-
    internal CT_definedNames definedNames = null;
    //calcPr?_  - -
    internal CT_calcPr calcPr = null;

    //Extra
    internal CT_Relationships workbookRelationships = null;

    internal XlsxBookData xlsxBookData = null;
    public CT_workbook() {
    }
    /// <summary>
    /// The parent defaults to null, so a workbook can be parsed as a root node.
    /// </summary>
    public CT_workbook(XmlReader reader, XlsxBase parent = null) { SetParent(parent, null); GetElementData(reader); }
    /// <summary>
    /// Drops the references to the parsed child nodes only on the first managed dispose, but calls
    /// the base Dispose every time.
    /// </summary>
    protected override void Dispose(bool disposing) {
        if (!disposed) {
            if (disposing) {
                // Release the managed resources you added in
                // this derived class here.
                bookViews = null;
                calcPr = null;
                definedNames = null;
                workbookPr = null;
                fileVersion = null;
                sheets = null;
                workbookRelationships = null;
            }
            // Release the unmanaged resources you added in
            // this derived class here.
        }
        // Call Dispose on your base class.
        base.Dispose(disposing);
    }

    /// <summary>
    /// Reads name and conformance, then dispatches each child element by name. The six known ones
    /// fill their typed field, and anything else is kept as a default node.
    /// </summary>
    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);

        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "name":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref name, reader);
                        break;
                    case "conformance":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref conformance, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            // Returning to the element node matters here: IsEmptyElement and the following Read
            // are only meaningful from the element, not from its last attribute.
            reader.MoveToElement(); //Moves the reader back to the element node.
        }

        //Empty?
        if (reader.IsEmptyElement) { return true; }
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) break;
            if (reader.NodeType == XmlNodeType.Element) {
                switch (reader.Name) {
                    case "sheets":
                        // Parsed through CT_sheets, which also works out maxSheetId over all sheet
                        // entries.
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_sheets>(ref sheets, reader);
                        break;
                    case "bookViews":
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_bookViews>(ref bookViews, reader);
                        break;
                    case "calcPr":
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_calcPr>(ref calcPr, reader);
                        break;
                    case "definedNames":
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_definedNames>(ref definedNames, reader);
                        break;
                    case "workbookPr":
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_workbookPr>(ref workbookPr, reader);
                        break;
                    case "fileVersion":
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_fileVersion>(ref fileVersion, reader);
                        break;
                    default:
                        AppendDefaultNodeList(reader);
                        break;
                };
            }
        }

        return true;
    }

    //Additional
    internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI) {
        // definedNames is written first through its own SetElementData, then the generic writer
        // runs with the same xml and namespace. Only the generic writer's result is returned; the
        // definedNames call's result is not used.
        if (definedNames != null) { definedNames.SetElementData(xml, namespaceURI); }
        return SetDefaultElementData(entry, xml, namespaceURI);
    }
}
/// <summary>
/// Holds a single rgb attribute and learns any other attribute as it is; child content is not read.
/// </summary>
class CT_rgbColor : XlsxBase {
    internal XlsxBaseAttr rgb = null;//-
    public CT_rgbColor() {
    }
    public CT_rgbColor(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {
        SetOriginalNodeName(reader);
        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "rgb":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rgb, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }
        return true;
    }
}

//CT_COMMON
class CT_COMMON_has_val_only : XlsxBase {
    /// <summary>
    /// Value of the val attribute, the only attribute this shared element shape stores in a typed
    /// field.
    /// </summary>
    internal XlsxBaseAttr val = null;
    public CT_COMMON_has_val_only() {
    }
    public CT_COMMON_has_val_only(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {
        SetOriginalNodeName(reader);
        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "val":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref val, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }
        return true;
    }
}
/// <summary>
/// Keeps the element's text in nodeValue, including whitespace-only text. When several text nodes
/// occur, the last one wins, and child elements go to the default list.
/// </summary>
class CT_COMMON_has_int_only : XlsxBase {
    public CT_COMMON_has_int_only() {
    }
    public CT_COMMON_has_int_only(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {
        SetOriginalNodeName(reader);
        //Empty?
        if (reader.IsEmptyElement) { return true; }
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) break;
            if (reader.NodeType == XmlNodeType.Text
                || reader.NodeType == XmlNodeType.Whitespace
                || reader.NodeType == XmlNodeType.SignificantWhitespace
                ) { nodeValue = reader.Value; }
            else if (reader.NodeType == XmlNodeType.Element) {
                AppendDefaultNodeList(reader);
            }
        }

        return true;
    }
}

/// <summary>
/// Like the int variant, except that plain Whitespace nodes are not taken, so indentation around
/// child elements does not overwrite the value; SignificantWhitespace still is.
/// </summary>
class CT_COMMON_has_string_only : XlsxBase {
    public CT_COMMON_has_string_only() {
    }
    public CT_COMMON_has_string_only(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {
        SetOriginalNodeName(reader);
        //Empty?
        if (reader.IsEmptyElement) { return true; }
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) break;
            if (reader.NodeType == XmlNodeType.Text
                || reader.NodeType == XmlNodeType.SignificantWhitespace
                ) { nodeValue = reader.Value; }
            else if (reader.NodeType == XmlNodeType.Element) {
                AppendDefaultNodeList(reader);
            }
        }

        return true;
    }
}


/// <summary>
/// Stores every attribute generically and keeps the text content in nodeValue; it returns as soon
/// as it reads any EndElement.
/// </summary>
class CT_COMMON_HeaderFooter : XlsxBase {
    internal int sortOrder = 0;
    public CT_COMMON_HeaderFooter() {
    }
    public CT_COMMON_HeaderFooter(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {
        SetOriginalNodeName(reader);
        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }

        //Empty?
        if (reader.IsEmptyElement) { return true; }
        // Text, whitespace and significant whitespace all overwrite nodeValue, so the last text
        // node read before the end tag is the one kept.
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) {
                return true;
            }
            if (reader.NodeType == XmlNodeType.Text
                || reader.NodeType == XmlNodeType.Whitespace
                || reader.NodeType == XmlNodeType.SignificantWhitespace
                ) { nodeValue = reader.Value; }
        }
        return true;
    }
}
/// <summary>
/// Color element whose attributes are mirrored in colorDefine: TagToKey fills it after parsing, and
/// KeyToTag writes it back into attributes.
/// </summary>
class CT_color : XlsxBase {
    internal XlsxBaseAttr _auto = null;//-
    internal XlsxBaseAttr indexed = null;//-
    internal XlsxBaseAttr rgb = null;//-
    internal XlsxBaseAttr theme = null;//-
    internal XlsxBaseAttr tint = null;//-
    internal ColorDefine colorDefine = new ColorDefine();
    public CT_color() {
    }
    public CT_color(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {
        SetOriginalNodeName(reader);
        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "auto":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref _auto, reader);
                        break;
                    case "indexed":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref indexed, reader);
                        break;
                    case "rgb":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rgb, reader);
                        break;
                    case "theme":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref theme, reader);
                        break;
                    case "tint":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref tint, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }

        // Runs after the attribute loop so that all five attributes are known before any
        // conversion.
        TagToKey();

        return true;
    }

    /// <summary>
    /// Each Set_ call happens only for a valid attribute, in the order indexed, theme, auto, rgb,
    /// tint. indexed and theme go through uint.Parse and rgb through XlsxShared.hexToUint.
    /// </summary>
    internal void TagToKey() {
        if (XlsxBaseAttr.IsValid(indexed)) { colorDefine.Set_indexed(uint.Parse(indexed.value)); }
        if (XlsxBaseAttr.IsValid(theme)) { colorDefine.Set_theme(uint.Parse(theme.value)); }

        if (XlsxBaseAttr.IsValid(_auto)) {
            uint _uintValue;
            // An auto value that is not an unsigned number, such as true, is taken as 1; a numeric
            // value such as 0 is passed on as it is.
            if (!uint.TryParse(_auto.value, out _uintValue)) { _uintValue = 1; }
            colorDefine.Set_auto(_uintValue);
        }

        if (XlsxBaseAttr.IsValid(rgb)) { uint uintValue = XlsxShared.hexToUint(rgb.value); colorDefine.Set_rgb(uintValue); }

        if (XlsxBaseAttr.IsValid(tint)) {
            double doubleValue;
            // Parsed with the invariant culture so a decimal point is read the same under any
            // locale; if parsing fails, doubleValue is 0 and that 0 is stored.
            double.TryParse(tint.value, NumberStyles.Float, CultureInfo.InvariantCulture, out doubleValue);
            colorDefine.Set_tint(doubleValue);
        }
    }

    /// <summary>
    /// Rebuilds attributes from the bits set in colorDefine.validFlgs. A missing attribute object
    /// is created and registered with LearnAttribute. Attributes whose bit is clear are left
    /// untouched, so values from an earlier parse stay.
    /// </summary>
    internal void KeyToTag() {
        if ((colorDefine.validFlgs & ColorDefine.KEY_VALID_indexed) != 0) {
            if (indexed == null) indexed = new XlsxBaseAttr();
            indexed.value = colorDefine.indexed.ToString();
            LearnAttribute("indexed", null, indexed);
        }
        if ((colorDefine.validFlgs & ColorDefine.KEY_VALID_auto) != 0) {
            if (_auto == null) _auto = new XlsxBaseAttr();
            // The boolean is written as 1 or 0, the same numeric form TagToKey accepts on the way
            // in.
            _auto.value = colorDefine._auto ? "1" : "0";
            LearnAttribute("auto", null, _auto);
        }
        if ((colorDefine.validFlgs & ColorDefine.KEY_VALID_rgb) != 0) {
            if (rgb == null) rgb = new XlsxBaseAttr();
            // Eight uppercase hex digits with leading zeros, for example 0xFF0000 becomes
            // 00FF0000.
            rgb.value = string.Format("{0:X8}", colorDefine.rgb);
            LearnAttribute("rgb", null, rgb);
        }
        if ((colorDefine.validFlgs & ColorDefine.KEY_VALID_theme) != 0) {
            if (theme == null) theme = new XlsxBaseAttr();
            theme.value = colorDefine.theme.ToString();
            LearnAttribute("theme", null, theme);
        }
        if ((colorDefine.validFlgs & ColorDefine.KEY_VALID_tint) != 0) {
            if (tint == null) tint = new XlsxBaseAttr();
            // Seventeen decimals under the invariant culture, for example -0.25 becomes
            // -0.25000000000000000.
            tint.value = string.Format(CultureInfo.InvariantCulture, "{0:f17}", colorDefine.tint);
            LearnAttribute("tint", null, tint);
        }
    }
}

/// <summary>
/// Keeps the imageId and texture attributes as text; no child content is read.
/// </summary>
class CT_imageFill : XlsxBase {
    internal XlsxBaseAttr imageId = null;
    internal XlsxBaseAttr texture = null;
    public CT_imageFill() {
    }
    public CT_imageFill(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);

        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "imageId":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref imageId, reader);
                        break;
                    case "texture":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref texture, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }
        return true;
    }
}

/// <summary>
/// Pattern fill with its type and optional foreground and background colors, each parsed as a full
/// CT_color so its colorDefine is already filled.
/// </summary>
class CT_patternFill : XlsxBase {
    internal XlsxBaseAttr patternType = null;
    internal CT_color bgColor = null;
    internal CT_color fgColor = null;
    public CT_patternFill() {
    }
    public CT_patternFill(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }
    protected override void Dispose(bool disposing) {
        if (!disposed) {
            if (disposing) {
                // Release the managed resources you added in
                // this derived class here.
                fgColor = null;
                bgColor = null;
            }
            // Release the unmanaged resources you added in
            // this derived class here.
        }
        // Call Dispose on your base class.
        base.Dispose(disposing);
    }
    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);

        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "patternType":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref patternType, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }

        //Empty?
        if (reader.IsEmptyElement) { return true; }
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) break;
            if (reader.NodeType == XmlNodeType.Element) {
                switch (reader.Name) {
                    case "fgColor":
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_color>(ref fgColor, reader);
                        break;
                    case "bgColor":
                        GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_color>(ref bgColor, reader);
                        break;
                    default:
                        AppendDefaultNodeList(reader);
                        break;
                };
            }
        }

        return true;
    }
}

/// <summary>
/// Gradient stop with a position attribute; color children are parsed as CT_color and added to the
/// main child list.
/// </summary>
class CT_stop : XlsxBase {
    internal XlsxBaseAttr position = null;
    internal CT_color color = null;
    public CT_stop() {
    }
    public CT_stop(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }
    protected override void Dispose(bool disposing) {
        if (!disposed) {
            if (disposing) {
                // Release the managed resources you added in
                // this derived class here.
                color = null;
            }
            // Release the unmanaged resources you added in
            // this derived class here.
        }
        // Call Dispose on your base class.
        base.Dispose(disposing);
    }
    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);

        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "position":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref position, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }

        //Empty?
        if (reader.IsEmptyElement) { return true; }
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) break;
            if (reader.NodeType == XmlNodeType.Element) {
                switch (reader.Name) {
                    case "color":
                        GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_color>(reader);
                        break;
                    default:
                        AppendDefaultNodeList(reader);
                        break;
                };
            }
        }

        return true;
    }
}

/// <summary>
/// Gradient fill whose geometry and type attributes stay as text, while every stop child is
/// appended to the main child list.
/// </summary>
class CT_gradientFill : XlsxBase {
    internal XlsxBaseAttr bottom = null;
    internal XlsxBaseAttr degree = null;
    internal XlsxBaseAttr left = null;
    internal XlsxBaseAttr right = null;
    internal XlsxBaseAttr top = null;
    internal XlsxBaseAttr type = null;

    internal CT_stop stop = null;

    public CT_gradientFill() {
    }
    public CT_gradientFill(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }
    protected override void Dispose(bool disposing) {
        if (!disposed) {
            if (disposing) {
                // Release the managed resources you added in
                // this derived class here.
                stop = null;
            }
            // Release the unmanaged resources you added in
            // this derived class here.
        }
        // Call Dispose on your base class.
        base.Dispose(disposing);
    }

    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);

        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "top":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref top, reader);
                        break;
                    case "left":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref left, reader);
                        break;
                    case "right":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref right, reader);
                        break;
                    case "bottom":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref bottom, reader);
                        break;
                    case "type":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref type, reader);
                        break;
                    case "degree":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref degree, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }

        //Empty?
        if (reader.IsEmptyElement) { return true; }
        while (reader.Read()) {
            if (reader.NodeType == XmlNodeType.EndElement) break;
            if (reader.NodeType == XmlNodeType.Element) {
                switch (reader.Name) {
                    case "stop":
                        GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_stop>(reader);
                        break;
                    default:
                        AppendDefaultNodeList(reader);
                        break;
                };
            }
        }

        return true;
    }
}

/// <summary>
/// Cell protection flags hidden and locked, kept as attribute text.
/// </summary>
class CT_protection : XlsxBase {
    internal XlsxBaseAttr hidden = null;
    internal XlsxBaseAttr locked = null;
    public CT_protection() {
    }
    public CT_protection(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }

    internal override bool GetElementData(XmlReader reader) {

        SetOriginalNodeName(reader);

        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "hidden":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref hidden, reader);
                        break;
                    case "locked":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref locked, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }

        return true;
    }
}

//////////////////////////////////////

class BorderDefine {
    //Style
    internal int styleNo = 0;
    internal ColorDefine col = new ColorDefine();

    /// <summary>
    /// Unpacks a packed line-style number into a new BorderDefine, with the color stored as an
    /// indexed color.
    /// </summary>
    static internal BorderDefine ConvertOldLineStyle(uint lineStyle) {
        BorderDefine def = new BorderDefine();
        // The low four bits give the style and bits 8 to 15 the color index: 0x0A03 gives style 3
        // and color 10.
        uint styleNo = (lineStyle & 0x000F);
        uint color = (lineStyle & 0xff00) >> 8;
        // A zero style becomes 1, and a color of 0 or above 64 becomes 64, so 0x0000 gives style 1
        // with color 64.
        if (styleNo <= 0) { styleNo = 1; ; }
        if (color <= 0 || color > 64) { color = 64; }

        def.styleNo = (int)styleNo;
        def.col.Set_indexed(color);

        return def;
    }
    /// <summary>
    /// Orders by styleNo first, then by color through ColorDefine.Compare, and returns 0 only when
    /// both match. The styleNo difference itself is returned, not just its sign.
    /// </summary>
    static internal int Compare(BorderDefine item1, BorderDefine item2) {
        int n;
        if ((n = (item1.styleNo - item2.styleNo)) != 0) { return n; }
        return ColorDefine.Compare(item1.col, item2.col);
    }
    /// <summary>
    /// Copies into the object s already refers to; when s is null nothing happens and no object is
    /// created.
    /// </summary>
    internal void CopyTo(ref BorderDefine s) {
        if (s == null) { return; }
        this.col.CopyTo(ref s.col);
        s.styleNo = this.styleNo;
    }
}

/// <summary>
/// Seven border lines addressed by the DEF_BorderIndex constants, plus a diagonal value copied
/// along with them.
/// </summary>
class BorderKey {
    internal const int DEF_BorderIndex_left = 0;
    internal const int DEF_BorderIndex_right = 1;
    internal const int DEF_BorderIndex_top = 2;
    internal const int DEF_BorderIndex_bottom = 3;
    internal const int DEF_BorderIndex_diagonal = 4;
    internal const int DEF_BorderIndex_vertical = 5;
    internal const int DEF_BorderIndex_horizontal = 6;
    internal const int DEF_BorderIndex_Count = 7;

    /// <summary>
    /// The length equals DEF_BorderIndex_Count, and the constructor fills every slot, so all
    /// entries are non-null after construction.
    /// </summary>
    internal BorderDefine[] pos = new BorderDefine[DEF_BorderIndex_Count];
    internal uint diagonal = 0;
    public BorderKey() {
        for (int i = 0; i < DEF_BorderIndex_Count; i++) {
            pos[i] = new BorderDefine();
        }
    }
    /// <summary>
    /// Copies slot by slot into the target's existing BorderDefine objects; a null target slot is
    /// skipped by that slot's CopyTo.
    /// </summary>
    internal void CopyTo(ref BorderKey s) {
        if (s == null) { return; }
        s.diagonal = this.diagonal;
        for (int i = 0; i < DEF_BorderIndex_Count; i++) {
            this.pos[i].CopyTo(ref s.pos[i]);
        }
    }
}

/// <summary>
/// Plain font attributes; CopyTo transfers every numeric field and then the color into the target's
/// existing color object.
/// </summary>
class FontDefine {
    internal double sz;
    internal int b;
    internal int i;
    internal int strike;
    internal int outline;
    internal int shadow;
    internal int condense;
    internal int extend;
    internal int u;
    internal int vertAlign;
    internal int scheme;
    internal int family;
    internal int charset;
    internal ColorDefine col = new ColorDefine();
    internal void CopyTo(ref FontDefine s) {
        if (s == null) { return; }
        s.b = this.b;
        s.charset = this.charset;
        s.condense = this.condense;
        s.extend = this.extend;
        s.family = this.family;
        s.i = this.i;
        s.outline = this.outline;
        s.scheme = this.scheme;
        s.shadow = this.shadow;
        s.strike = this.strike;
        s.sz = this.sz;
        s.u = this.u;
        s.vertAlign = this.vertAlign;
        this.col.CopyTo(ref s.col);
    }
}
class FontKey {
    internal FontDefine attr = new FontDefine();
    internal string name = null;
    /// <summary>
    /// name is assigned, not duplicated, which is enough because strings are immutable.
    /// </summary>
    internal void CopyTo(ref FontKey s) {
        if (s == null) { return; }
        this.attr.CopyTo(ref s.attr);
        s.name = this.name;
    }
}
/// <summary>
/// Every numeric field starts at -1; CopyTo transfers all of them together with both colors.
/// </summary>
class FillDefine {
    internal int patternType = -1;
    internal int gradientFillType = -1;
    internal int imageId = -1;
    internal int texture = -1;
    internal double left = -1;
    internal double right = -1;
    internal double top = -1;
    internal double bottom = -1;
    internal double degree = -1;
    internal ColorDefine fgcol = new ColorDefine();
    internal ColorDefine bgcol = new ColorDefine();
    internal void CopyTo(ref FillDefine s) {
        if (s == null) { return; }
        this.bgcol.CopyTo(ref s.bgcol);
        s.bottom = this.bottom;
        s.degree = this.degree;
        this.fgcol.CopyTo(ref s.fgcol);
        s.gradientFillType = this.gradientFillType;
        s.imageId = this.imageId;
        s.left = this.left;
        s.patternType = this.patternType;
        s.right = this.right;
        s.texture = this.texture;
        s.top = this.top;
    }
}
class FillKey {
    internal FillDefine attr = new FillDefine();
    /// <summary>
    /// Delegates to FillDefine.CopyTo, so a null s or a null s.attr both leave the target
    /// unchanged.
    /// </summary>
    internal void CopyTo(ref FillKey s) {
        if (s == null) { return; }
        this.attr.CopyTo(ref s.attr);
    }
}

/// <summary>
/// One border line element: the style attribute and an optional color child are turned into
/// borderDefine after parsing.
/// </summary>
class CT_COMMON_has_BorderStyle : XlsxBase {
    internal XlsxBaseAttr style = null;
    internal CT_color color = null;

    internal BorderDefine borderDefine = new BorderDefine();
    public CT_COMMON_has_BorderStyle() {
    }
    public CT_COMMON_has_BorderStyle(XmlReader reader, XlsxBase parent) { SetParent(parent, null); GetElementData(reader); }
    protected override void Dispose(bool disposing) {
        if (!disposed) {
            if (disposing) {
                // Release the managed resources you added in
                // this derived class here.
                color = null;
            }
            // Release the unmanaged resources you added in
            // this derived class here.
        }
        // Call Dispose on your base class.
        base.Dispose(disposing);
    }
    internal override bool GetElementData(XmlReader reader) {
        SetOriginalNodeName(reader);
        if (reader.HasAttributes) {
            int n = reader.AttributeCount;
            for (int i = 0; i < n; i++) {
                reader.MoveToAttribute(i);
                switch (reader.Name) {
                    case "style":
                        GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref style, reader);
                        break;
                    default:
                        LearnAttribute(reader.Name, reader.Value);
                        break;
                }
            }
            reader.MoveToElement(); //Moves the reader back to the element node.
        }
        //Empty?
        if (!reader.IsEmptyElement) {
            while (reader.Read()) {
                if (reader.NodeType == XmlNodeType.EndElement) break;
                if (reader.NodeType == XmlNodeType.Element) {
                    switch (reader.Name) {
                        case "color":
                            GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_color>(ref color, reader);
                            break;
                        default:
                            AppendDefaultNodeList(reader);
                            break;
                    };
                }
            }
        }
        //Process
        if (XlsxBaseAttr.IsValid(style)) {
            // ST_BorderStyle.GetIndex maps the style text to the number stored in styleNo.
            int n = ST_BorderStyle.GetIndex(style.value);
            borderDefine.styleNo = n;
            if (color != null) borderDefine.col = color.colorDefine;
            else borderDefine.col.Set_auto(1);
        }
        return true;
    }
}
}

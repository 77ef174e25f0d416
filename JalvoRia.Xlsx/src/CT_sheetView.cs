/*
 * Reads a sheetView element. showZeros, tabSelected and workbookViewId get their own fields, and
 * every other attribute goes to LearnAttribute. A selection child is parsed into the selection
 * field, and any other child element is kept through AppendDefaultNodeList. Dispose drops the
 * selection reference before the base disposal.
 */
namespace JalvoRia.Xlsx
{
    using JalvoRia.ExcelCreator;
    using System.Xml;

    internal class CT_sheetView : XlsxBase
    {
        internal XlsxBaseAttr colorId;
        internal XlsxBaseAttr defaultGridColor;
        /// <summary>
        /// The parsed selection child, set through GET_ELEMNTDATA_MACRO_CHILD_NODE when a selection
        /// element is present and cleared on Dispose.
        /// </summary>
        internal CT_selection selection;
        internal XlsxBaseAttr rightToLeft;
        internal XlsxBaseAttr showFormulas;
        internal XlsxBaseAttr showGridLines;
        internal XlsxBaseAttr showOutlineSymbols;
        internal XlsxBaseAttr showRowColHeaders;
        internal XlsxBaseAttr showRuler;
        internal XlsxBaseAttr showWhiteSpace;
        internal XlsxBaseAttr showZeros;

        internal XlsxBaseAttr tabSelected;
        internal XlsxBaseAttr topLeftCell;
        internal XlsxBaseAttr view;
        internal XlsxBaseAttr windowProtection;
        internal XlsxBaseAttr workbookViewId;
        internal XlsxBaseAttr zoomScale;
        internal XlsxBaseAttr zoomScaleNormal;
        internal XlsxBaseAttr zoomScalePageLayoutView;
        internal XlsxBaseAttr zoomScaleSheetLayoutView;
        public CT_sheetView()
        {
        }

        public CT_sheetView(XmlReader reader, XlsxBase parent)
        {
            base.SetParent(parent, null);
            this.GetElementData(reader);
        }

        /// <summary>
        /// Clears the selection reference on the first explicit Dispose call, then always calls the
        /// base Dispose.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!base.disposed)
            {
                if (disposing)
                {
                    this.selection = null;
                }
            }
            base.Dispose(disposing);
        }

        internal override bool GetElementData(XmlReader reader)
        {
            base.SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                int capacity = reader.AttributeCount;
                for (int i = 0; i < capacity; i++)
                {
                    reader.MoveToAttribute(i);
                    string str;
                    // A matched attribute continues to the next index; a null or unmatched name
                    // reaches LearnAttribute.
                    if ((str = reader.Name) != null)
                    {
                        if (str == "showZeros")
                        {
                            base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.showZeros, reader);
                            continue;
                        }
                        if (str == "tabSelected")
                        {
                            base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.tabSelected, reader);
                            continue;
                        }
                        if (str == "workbookViewId")
                        {
                            base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.workbookViewId, reader);
                            continue;
                        }
                    }
                    base.LearnAttribute(reader.Name, reader.Value, null, false, -1);
                }
                // Returns to the element so that IsEmptyElement tests the sheetView itself, not
                // its last attribute.
                reader.MoveToElement();
            }
            if (!reader.IsEmptyElement)
            {
                // Reading stops at the first EndElement the reader reports. Text and other
                // non-element nodes are skipped.
                while (reader.Read())
                {
                    if (reader.NodeType == XmlNodeType.EndElement)
                    {
                        break;
                    }
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        string str;
                        // Only the element name selection is routed to the typed field; elements
                        // with other names are kept generically.
                        if (((str = reader.Name) != null) && (str == "selection"))
                        {
                            base.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_selection>(ref this.selection, reader);
                        }
                        else
                        {
                            base.AppendDefaultNodeList(reader, null, -1, false);
                        }
                    }
                }
            }
            return true;
        }
    }
}

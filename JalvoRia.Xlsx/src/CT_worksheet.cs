/*
 * Models a worksheet part. GetElementData reads the entry's XmlReader once, sending known children
 * into typed fields and keeping unknown ones in the default node list, then closes the reader. The
 * page-layout methods either read those fields or create missing nodes; these cover margins, page
 * setup, print options, header and footer, breaks, merged cells, drawing and column widths. Each
 * new node is inserted at an index found by searching the default node list for a neighbouring
 * element name. SetElementData writes nothing unless the sheet is modified; otherwise it writes
 * the break, merge and header/footer children before the default writer runs.
 */
using System.Globalization;
using System.Xml;


namespace JalvoRia.Xlsx{
	internal class CT_worksheet : XlsxBase
	{

		internal CT_sheetData sheetData;
		internal CT_dimension dimension;
		internal CT_sheetViews sheetViews;
		internal CT_sheetFormatPr sheetFormatPr;
		internal CT_cols cols;
		internal CT_phoneticPr phoneticPr;
		internal CT_printOptions printOptions;
		internal CT_pageMargins pageMargins;
		internal CT_pageSetup pageSetup;
		internal CT_headerFooter headerFooter;
		internal CT_drawing drawing;
		internal CT_mergeCells mergeCells;
		internal CT_colBreaks colBreaks;
		/// <summary>
		/// Row breaks use the same type as column breaks; rowBreakMode is set both when they are
		/// parsed and when they are created, which is what tells the two apart.
		/// </summary>
		internal CT_colBreaks rowBreaks;
		internal CT_sheetProtection sheetProtection;
		internal CT_hyperlinks hyperlinks;
		internal CT_extLst extLst;
		internal CT_controls controls;
		internal CT_AlternateContent alternateContent;
		internal CT_SHEET_autoFilter autoFilter;
		internal CT_conditionalFormatting conditionalFormatting;
		internal CT_dataValidations dataValidations;

		internal XlsxBookData xlsxBookData;
		internal XlsxSheetData xlsxSheetData;

		/// <summary>
		/// Neither ownSheetIndex nor maxShapeId is changed inside this class; they start at -1 and
		/// 0.
		/// </summary>
		internal int ownSheetIndex = -1;
		internal int maxShapeId = 0;


		public CT_worksheet()
		{
		}

		/// <summary>
		/// Parsing happens in the constructor and closes the entry's reader, so the entry cannot be
		/// read again afterwards.
		/// </summary>
		public CT_worksheet(XlsxBase parent, XmlsEntry entry)
		{
			SetParent(parent, null);
			GetElementData(entry);
		}


		protected override void Dispose(bool disposing)
		{
			if (!this.disposed){

				if (disposing){

					// CT_worksheet member
					if (sheetData != null){
						sheetData.Dispose();
						sheetData = null;
					}
					dimension = null;
					sheetViews = null;
					sheetFormatPr = null;
					cols = null;
					phoneticPr = null;
					printOptions = null;
					pageMargins = null;
					pageSetup = null;
					headerFooter = null;
					drawing = null;
					mergeCells = null;
					colBreaks = null;
					rowBreaks = null;
					sheetProtection = null;
					hyperlinks = null;
					extLst = null;
					controls = null;
					alternateContent = null;
					autoFilter = null;

				}
			}
			base.Dispose(disposing);
		}


		internal bool GetElementData(XmlsEntry entry)
		{
			// This method is the last user of the entry's reader, because it closes the reader
			// before returning.
			XmlReader reader = entry.xlsxXml.reader;

			SetOriginalNodeName(reader);

			if (reader.HasAttributes){

				int attributeCount = reader.AttributeCount;
				for (int i = 0; i < attributeCount; i++){

					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}

				// Returns the reader from the last attribute to the element so that Read advances
				// into the children.
				reader.MoveToElement();
			}

			// The loop ends at the first EndElement it reads.
			while (reader.Read()){

				if (reader.NodeType == XmlNodeType.EndElement){
					break;
				}

				if (reader.NodeType == XmlNodeType.Element){

					switch (reader.Name){

						case "sheetData":
							// Unlike the other children, sheetData is built from the entry and
							// this sheet, then registered in the default node list together with
							// the reader.
							sheetData = new CT_sheetData(entry, this);
							AppendDefaultNodeList(reader, sheetData);
							break;

						case "dimension":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_dimension>(ref dimension, reader);
							break;

						case "sheetViews":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_sheetViews>(ref sheetViews, reader);
							break;

						case "sheetFormatPr":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_sheetFormatPr>(ref sheetFormatPr, reader);
							break;

						case "cols":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cols>(ref cols, reader);
							break;

						case "phoneticPr":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_phoneticPr>(ref phoneticPr, reader);
							break;

						case "printOptions":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_printOptions>(ref printOptions, reader);
							break;

						case "pageMargins":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_pageMargins>(ref pageMargins, reader);
							break;

						case "pageSetup":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_pageSetup>(ref pageSetup, reader);
							break;

						case "headerFooter":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_headerFooter>(ref headerFooter, reader);
							break;

						case "drawing":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_drawing>(ref drawing, reader);
							break;

						case "mergeCells":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_mergeCells>(ref mergeCells, reader);
							break;

						case "colBreaks":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_colBreaks>(ref colBreaks, reader);
							break;

						case "rowBreaks":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_colBreaks>(ref rowBreaks, reader);
							break;

						case "hyperlinks":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_hyperlinks>(ref hyperlinks, reader);
							break;

						case "extLst":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_extLst>(ref extLst, reader);
							break;

						case "controls":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_controls>(ref controls, reader);
							break;

						case "mc:AlternateContent":
							// Both the prefixed and the unprefixed AlternateContent spellings fill
							// the same field.
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_AlternateContent>(ref alternateContent, reader);
							break;

						case "autoFilter":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_SHEET_autoFilter>(ref autoFilter, reader);
							break;

						// strict (transitional)
						case "AlternateContent":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_AlternateContent>(ref alternateContent, reader);
							break;

						case "conditionalFormatting":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_conditionalFormatting>(reader);
							break;

						case "dataValidations":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_dataValidations>(ref dataValidations, reader);
							break;

						case "sheetProtection":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_sheetProtection>(ref sheetProtection, reader);
							break;

						default:
							// Unrecognised child elements are kept through AppendDefaultNodeList
							// rather than dropped.
							AppendDefaultNodeList(reader);
							break;

					} // switch (reader.Name)
				}
			} // while (reader.Read())

			// check explicity pageBreaks
			if (rowBreaks != null){
				// Parsed rowBreaks arrive through the same case handling as colBreaks, so the row
				// flag has to be applied after reading finishes.
				rowBreaks.rowBreakMode = true;
			}

			reader.Close();
			return true;
		}
		
		
		internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{
			// An unmodified sheet writes nothing and still reports success.
			if (!modify){
				return true;
			}

			// These four children have SetElementData called on them before the default node list
			// is written by SetDefaultElementData.
			if (colBreaks != null){
				colBreaks.SetElementData(xml, namespaceURI);
			}

			if (rowBreaks != null){
				rowBreaks.SetElementData(xml, namespaceURI);
			}

			if (mergeCells != null){
				mergeCells.SetElementData(xml, namespaceURI);
			}

			if (headerFooter != null){
				headerFooter.SetElementData(xml, namespaceURI);
			}

			return SetDefaultElementData(entry, xml, namespaceURI);
		}


		// cols ( columnWidths api ) ///////////////////////////////////////////////

		internal CT_col SelectColumn(int rx)
		{
			// Returns null when the sheet has no cols element; it never creates one.
			if (cols == null){
				return null;
			}

			return cols.SelectColumn(rx);
		}


		internal CT_col CreateColumn(ColumnKey columnKey)
		{
			// A cols node is created lazily and anchored by the index of sheetData.
			if (cols == null){
				cols = new CT_cols();
				cols.SetParent(this, "cols");
				AppendDefaultNodeList(null, cols, SearchDefaultNodeList("sheetData"), false);
			}

			if (cols == null){
				return null;
			}

			return cols.CreateColumn(columnKey);
		}


		// CT_worksheet ( worksheet api ) ////////////////////////////////////////

		// merge cell
		internal bool SetMergeCell(int sx, int sy, int ex, int ey, bool deleteThisData, bool mergeCellAreaCheckMode)
		{
			if (mergeCells == null){

				// A new mergeCells node starts with count "1" registered as an attribute, and is
				// positioned at phoneticPr's index, or at pageMargins' index when phoneticPr is
				// absent.
				mergeCells = new CT_mergeCells();
				mergeCells.count = new XlsxBaseAttr();
				mergeCells.SetParent(this, "mergeCells");
				mergeCells.count.value = "1";
				mergeCells.LearnAttribute("count", null, mergeCells.count, false);

				// SORT
				int add = SearchDefaultNodeList("phoneticPr");
				if (add == -1){
					add = SearchDefaultNodeList("pageMargins");
				}
				//

				AppendDefaultNodeList(null, mergeCells, add);
			}

			if (mergeCells == null){
				return false;
			}

			// The result comes from mergeCells.SetMergeCell, which receives both flags unchanged.
			return mergeCells.SetMergeCell(sx, sy, ex, ey, deleteThisData, mergeCellAreaCheckMode);
		}


		// colBreaks
		internal int SetColBreak(int sx, bool deleteThisData)
		{
			if (colBreaks == null){

				// rowBreaks is created first so that the later search for "rowBreaks" finds an
				// index at which to place colBreaks.
				if (rowBreaks == null){
					// for interop (excel does it)
					SetRowBreak(0, false);
				}

				// A new colBreaks node starts with count and manualBreakCount both "1", each
				// registered as an attribute.
				colBreaks = new CT_colBreaks();
				colBreaks.count = new XlsxBaseAttr();
				colBreaks.manualBreakCount = new XlsxBaseAttr();
				colBreaks.SetParent(this, "colBreaks");
				colBreaks.count.value = "1";
				colBreaks.manualBreakCount.value = "1";
				colBreaks.LearnAttribute("count", null, colBreaks.count, false);
				colBreaks.LearnAttribute("manualBreakCount", null, colBreaks.manualBreakCount, false);

				// SORT
				AppendDefaultNodeList(null, colBreaks, SearchDefaultNodeList("rowBreaks"), true);
			}

			if (colBreaks == null){
				return 50; // XLSX_ERR_FILE_UPDATEBREAK;
			}

			// The result comes from SetBreak on the colBreaks node.
			return colBreaks.SetBreak(sx, deleteThisData);
		}


		// rowBreaks
		internal int SetRowBreak(int sy, bool deleteThisData)
		{
			if (rowBreaks == null){
				rowBreaks = new CT_colBreaks();
				rowBreaks.count = new XlsxBaseAttr();
				rowBreaks.manualBreakCount = new XlsxBaseAttr();
				rowBreaks.SetParent(this, "rowBreaks");
				// The row flag is set at creation, before any break is added.
				rowBreaks.rowBreakMode = true;
				rowBreaks.count.value = "1";
				rowBreaks.manualBreakCount.value = "1";
				rowBreaks.LearnAttribute("count", null, rowBreaks.count, false);
				rowBreaks.LearnAttribute("manualBreakCount", null, rowBreaks.manualBreakCount, false);

				// SORT
				int add = SearchDefaultNodeList("colBreaks");
				if (add == -1){
					add = SearchDefaultNodeList("cellWatches");
				}
				if (add == -1){
					add = SearchDefaultNodeList("ignoredErrors");
				}
				if (add == -1){
					add = SearchDefaultNodeList("drawing");
				}
				if (add == -1){
					add = SearchDefaultNodeList("legacyDrawing");
				}
				AppendDefaultNodeList(null, rowBreaks, add);
			}

			if (rowBreaks == null){
				return 50; // XLSX_ERR_FILE_UPDATEBREAK
			}

			return rowBreaks.SetBreak(sy, deleteThisData);
		}


		// col Width
		internal bool GetColWidth(int sx, ref double colWidth)
		{
			if (cols == null){
				return false;
			}

			CT_col column = cols.SelectColumn(sx);
			if (column == null){
				return false;
			}

			// A width attribute is required; hidden is only checked after that, so a hidden column
			// with no width returns false. For example, width "8.43" with hidden "1" gives 0, and
			// with no hidden attribute it gives 8.43.
			if (XlsxBaseAttr.IsValid(column.width)){
				if (XlsxBaseAttr.IsValid(column.hidden) && (column.hidden.value == "1" || column.hidden.value == "true")){
					colWidth = 0;
					return true;
				}
				else {
					// An unparseable width leaves colWidth at 0 but still returns true.
					double.TryParse(column.width.value, NumberStyles.Float, CultureInfo.InvariantCulture, out colWidth);
					return true;
				}
			}

			return false;
		}


		internal bool SetColWidth(int sx, double colWidth)
		{
			// Negative widths and column indexes outside 0..16383 are rejected before any node is
			// created.
			if (colWidth < 0) { return false; }
			if (sx < 0 || sx > 16383) { return false; }

			// Builds a single-column range: for sx 3 the key spans min 3 to max 3 with the
			// requested width.
			ColumnKey columnKey = new ColumnKey();
			columnKey.min = sx;
			columnKey.max = sx;
			columnKey.width = colWidth;

			CT_col column = CreateColumn(columnKey);
			if (column == null){
				return false;
			}

			return true;
		}


		// XF
		internal int GetColXfNo(int sx)
		{
			if (cols == null){
				return -1;
			}

			CT_col column = cols.SelectColumn(sx);
			// -1 means no style is set; a style value that cannot be parsed yields 0, because
			// TryParse writes 0 on failure.
			if (column == null || column.style == null){
				return -1;
			}

			int xfNo = 0;
			int.TryParse(column.style.value, out xfNo);
			return xfNo;
		}


		// pageMargins
		internal bool SetPageMargins(double left, double right, double top, double bottom, double header, double footer)
		{
			// A pageMargins node is created lazily and anchored by the index of phoneticPr.
			if (pageMargins == null){
				pageMargins = new CT_pageMargins();
				pageMargins.SetParent(this, "pageMargins");

				// SORT
				AppendDefaultNodeList(null, pageMargins, SearchDefaultNodeList("phoneticPr"), true);

			}

			// All six attributes are made non-null so the assignments and the default checks below
			// can dereference them.
			if (pageMargins.left == null)   { pageMargins.left   = new XlsxBaseAttr(); }
			if (pageMargins.right == null)  { pageMargins.right  = new XlsxBaseAttr(); }
			if (pageMargins.top == null)    { pageMargins.top    = new XlsxBaseAttr(); }
			if (pageMargins.bottom == null) { pageMargins.bottom = new XlsxBaseAttr(); }
			if (pageMargins.header == null) { pageMargins.header = new XlsxBaseAttr(); }
			if (pageMargins.footer == null) { pageMargins.footer = new XlsxBaseAttr(); }

			// A negative argument keeps the current value, so SetPageMargins(0.5, -1, -1, -1, -1,
			// -1) changes only left.
			if (left   >= 0) { pageMargins.left.value   = left.ToString(CultureInfo.InvariantCulture); }
			if (right  >= 0) { pageMargins.right.value  = right.ToString(CultureInfo.InvariantCulture); }
			if (top    >= 0) { pageMargins.top.value    = top.ToString(CultureInfo.InvariantCulture); }
			if (bottom >= 0) { pageMargins.bottom.value = bottom.ToString(CultureInfo.InvariantCulture); }
			if (header >= 0) { pageMargins.header.value = header.ToString(CultureInfo.InvariantCulture); }
			if (footer >= 0) { pageMargins.footer.value = footer.ToString(CultureInfo.InvariantCulture); }

			// Defaults fill only values that are still null, so a fresh node called with all
			// arguments negative receives all six defaults.
			if (pageMargins.left.value == null)   { pageMargins.left.value = "0.7874"; }
			if (pageMargins.right.value == null)  { pageMargins.right.value = "0.7874"; }
			if (pageMargins.top.value == null)    { pageMargins.top.value = "0.98425"; }
			if (pageMargins.bottom.value == null) { pageMargins.bottom.value = "0.98425"; }
			if (pageMargins.header.value == null) { pageMargins.header.value = "0.3"; }
			if (pageMargins.footer.value == null) { pageMargins.footer.value = "0.3"; }

			// SORT
			int count = pageMargins.attributeList.Count;
			for (int i = 0; i < count; i++){

				// not sort
				pageMargins.attributeList[i] = null;
			}
			pageMargins.attributeList.Clear();

			pageMargins.LearnAttribute("left", null, pageMargins.left, false);
			pageMargins.LearnAttribute("right", null, pageMargins.right, false);
			pageMargins.LearnAttribute("top", null, pageMargins.top, false);
			pageMargins.LearnAttribute("bottom", null, pageMargins.bottom, false);
			pageMargins.LearnAttribute("header", null, pageMargins.header, false);
			pageMargins.LearnAttribute("footer", null, pageMargins.footer, false);

			SetModify();
			return true;
		}


		internal bool GetPageMargins(ref double left, ref double right, ref double top, ref double bottom, ref double header, ref double footer)
		{
			// All outputs are zeroed first; each missing or unparseable attribute stays 0, and
			// false is returned only when there is no pageMargins node.
			left = 0;
			right = 0;
			top = 0;
			bottom = 0;
			header = 0;
			footer = 0;

			if (pageMargins == null){
				return false;
			}

			if (XlsxBaseAttr.IsValid(pageMargins.left)){
				double.TryParse(pageMargins.left.value, NumberStyles.Float, CultureInfo.InvariantCulture, out left);
			}
			if (XlsxBaseAttr.IsValid(pageMargins.right)){
				double.TryParse(pageMargins.right.value, NumberStyles.Float, CultureInfo.InvariantCulture, out right);
			}
			if (XlsxBaseAttr.IsValid(pageMargins.top)){
				double.TryParse(pageMargins.top.value, NumberStyles.Float, CultureInfo.InvariantCulture, out top);
			}
			if (XlsxBaseAttr.IsValid(pageMargins.bottom)){
				double.TryParse(pageMargins.bottom.value, NumberStyles.Float, CultureInfo.InvariantCulture, out bottom);
			}
			if (XlsxBaseAttr.IsValid(pageMargins.header)){
				double.TryParse(pageMargins.header.value, NumberStyles.Float, CultureInfo.InvariantCulture, out header);
			}
			if (XlsxBaseAttr.IsValid(pageMargins.footer)){
				double.TryParse(pageMargins.footer.value, NumberStyles.Float, CultureInfo.InvariantCulture, out footer);
			}

			return true;
		}


		// PageSetup (paperSize, scale, orientation, pageOrder)
		internal bool SetPageSetup(int paperSize, int scale, int orientation, int pageOrder)
		{
			// A pageSetup node is created lazily and anchored by the index of pageMargins.
			if (pageSetup == null){

				pageSetup = new CT_pageSetup();
				pageSetup.SetParent(this, "pageSetup");

				// SORT
				AppendDefaultNodeList(null, pageSetup, SearchDefaultNodeList("pageMargins"), true);

			}

			if (pageSetup.paperSize == null)  { pageSetup.paperSize  = new XlsxBaseAttr(); }
			if (pageSetup.scale == null)      { pageSetup.scale      = new XlsxBaseAttr(); }
			if (pageSetup.orientation == null){ pageSetup.orientation= new XlsxBaseAttr(); }
			if (pageSetup.pageOrder == null)  { pageSetup.pageOrder  = new XlsxBaseAttr(); }
			if (pageSetup.r_id == null)       { pageSetup.r_id       = new XlsxBaseAttr(); }

			// A negative argument keeps the current value. pageOrder 0 writes a blank value and
			// any other non-negative value writes "overThenDown". The orientation name comes from
			// ST_Orientation.GetName.
			if (paperSize   >= 0) { pageSetup.paperSize.value  = paperSize.ToString(); }
			if (scale       >= 0) { pageSetup.scale.value      = scale.ToString(); }
			if (orientation >= 0) { pageSetup.orientation.value = ST_Orientation.GetName(orientation); }
			if (pageOrder   >= 0) { pageSetup.pageOrder.value  = (pageOrder == 0) ? "" : "overThenDown"; }

			// Defaults fill only values that are still null: paperSize "9", blank pageOrder, scale
			// "100", portrait orientation and a blank r:id.
			if (pageSetup.paperSize.value == null)   { pageSetup.paperSize.value   = "9"; }
			if (pageSetup.pageOrder.value == null)   { pageSetup.pageOrder.value   = ""; }       // default is downThenOver so this attribute is blank
			if (pageSetup.scale.value == null)       { pageSetup.scale.value       = "100"; }
			if (pageSetup.orientation.value == null) { pageSetup.orientation.value = "portrait"; }
			if (pageSetup.r_id.value == null)        { pageSetup.r_id.value        = ""; }

			// SORT
			pageSetup.LearnAttribute("paperSize", null, pageSetup.paperSize, true);
			pageSetup.LearnAttribute("pageOrder", null, pageSetup.pageOrder, true);
			pageSetup.LearnAttribute("scale", null, pageSetup.scale, true);
			pageSetup.LearnAttribute("orientation", null, pageSetup.orientation, true);
			pageSetup.LearnAttribute("r:id", null, pageSetup.r_id, true);
			//

			SetModify();
			return true;
		}


		internal bool GetPageSetup(ref int paperSize, ref int scale, ref int orientation, ref int pageOrder)
		{
			// When no pageSetup node exists the outputs stay -1, -1, -1 and 0.
			paperSize   = -1;
			scale       = -1;
			orientation = -1;
			pageOrder   = 0;


			if (pageSetup == null){
				return false;
			}

			if (XlsxBaseAttr.IsValid(pageSetup.paperSize)){
				int.TryParse(pageSetup.paperSize.value, out paperSize);
			}
			if (XlsxBaseAttr.IsValid(pageSetup.scale)){
				int.TryParse(pageSetup.scale.value, out scale);
			}
			if (XlsxBaseAttr.IsValid(pageSetup.orientation)){
				// The orientation index is mapped back through ST_Orientation.GetIndex.
				orientation = ST_Orientation.GetIndex(pageSetup.orientation.value);
			}

			pageOrder = 0;
			// pageOrder becomes 1 only for the exact value "overThenDown"; a blank value or any
			// other value gives 0.
			if (XlsxBaseAttr.IsValid(pageSetup.pageOrder) && string.Compare(pageSetup.pageOrder.value, "overThenDown") == 0){
				pageOrder = 1;
			}

			return true;
		}


		// printOptions

		internal bool SetPrintOptions(int centerMode)
		{
			// A printOptions node is created lazily and anchored by the index of pageMargins.
			if (printOptions == null){
				printOptions = new CT_printOptions();
				printOptions.SetParent(this, "printOptions");

				// SORT
				AppendDefaultNodeList(null, printOptions, SearchDefaultNodeList("pageMargins"), false);
			}


			if (printOptions.horizontalCentered == null)  { printOptions.horizontalCentered = new XlsxBaseAttr(); }
			if (printOptions.verticalCentered == null)    { printOptions.verticalCentered   = new XlsxBaseAttr(); }

			// Bit 1 controls horizontal centering and bit 2 vertical, and every call overwrites
			// both. For example, centerMode 3 writes "1" to both, and 2 writes a blank horizontal
			// value and a vertical "1".
			printOptions.horizontalCentered.value = ((centerMode & 1) != 0) ? "1" : "";
			printOptions.verticalCentered.value   = ((centerMode & 2) != 0) ? "1" : "";

			// SORT
			printOptions.LearnAttribute("horizontalCentered", null, printOptions.horizontalCentered, true);
			printOptions.LearnAttribute("verticalCentered", null, printOptions.verticalCentered, true);
		   
			SetModify();
			return true;
		}


		internal bool GetPrintOptions(ref int centerMode)
		{
			centerMode = 0;

			if (printOptions == null){
				return false;
			}

			// Reverses the bit encoding and accepts both "1" and "true"; for example,
			// horizontalCentered "true" with verticalCentered absent gives 1.
			if (XlsxBaseAttr.IsValid(printOptions.horizontalCentered) && (printOptions.horizontalCentered.value == "1" || printOptions.horizontalCentered.value == "true")){
				centerMode |= 1;
			}
			if (XlsxBaseAttr.IsValid(printOptions.verticalCentered) && (printOptions.verticalCentered.value == "1" || printOptions.verticalCentered.value == "true")){
				centerMode |= 2;
			}

			return true;
		}


		// headerFooter - SetHeaderFooterMode
		internal bool SetHeaderFooterMode(int mode)
		{
			// A headerFooter node is created lazily, anchored at pageSetup, or at pageMargins when
			// there is no pageSetup.
			if (headerFooter == null){

				headerFooter = new CT_headerFooter();
				headerFooter.SetParent(this, "headerFooter");

				// SORT
				int add = SearchDefaultNodeList("pageSetup");
				if (add < 0){
					add = SearchDefaultNodeList("pageMargins");
				}
				AppendDefaultNodeList(null, headerFooter, add, true);

			}

			if (headerFooter.differentOddEven == null){ headerFooter.differentOddEven = new XlsxBaseAttr(); }
			if (headerFooter.differentFirst == null)  { headerFooter.differentFirst  = new XlsxBaseAttr(); }

			// Bit 1 sets differentOddEven and bit 2 sets differentFirst; mode 2, for example,
			// gives a blank differentOddEven and differentFirst "1".
			headerFooter.differentOddEven.value = ((mode & 1) != 0) ? "1" : "";
			headerFooter.differentFirst.value   = ((mode & 2) != 0) ? "1" : "";

			// SORT
			headerFooter.LearnAttribute("differentOddEven", null, headerFooter.differentOddEven, true);
			headerFooter.LearnAttribute("differentFirst", null, headerFooter.differentFirst, true);

			// This marks the headerFooter node modified, not this sheet through its own SetModify.
			headerFooter.SetModify();
			return true;
		}


		internal bool SetHeaderFooter(string newSheetName, bool footerMode, int mode)
		{
			// Here's a good description of the syntax:
			//    http://msdn.microsoft.com/en-us/library/htxy9e7f.aspx

			// If the text ends with a space or line feed, or has one right before
			// an &C or &R code, the whitespace is kept with xml:space="preserve".

			bool addWhitespace = false;
			if (!string.IsNullOrEmpty(newSheetName))
			{
				// Trailing whitespace is checked first; otherwise the loop looks for a space or
				// line feed two characters before an &C or &R code.
				char ch = newSheetName[newSheetName.Length-1];
				if((ch == ' ') || (ch == '\n')) 
				{
					addWhitespace = true;
				}
				else
				{
					// For "x &Cy", the loop starts at i = 3: newSheetName[2] is '&',
					// newSheetName[3] is 'C' and newSheetName[1] is a space, so addWhitespace
					// becomes true.
					for(int i = newSheetName.Length-2; i >= 2; --i) 
					{
						ch = newSheetName[i-2];
						if(newSheetName[i-1] == '&') 
						{
							if((newSheetName[i] == 'C') || (newSheetName[i] == 'R')) 
							{
								if((ch == ' ') || (ch == '\n')) 
								{
									addWhitespace = true;
									break;
								}
							}
						}
					}
				}
			}

			if (headerFooter == null){
				// Mode 0 creates the node with both flag attributes blank.
				SetHeaderFooterMode(0);
			}

			string name;
			CT_COMMON_HeaderFooter comHeaderFooter = new CT_COMMON_HeaderFooter();
			
			// Mode 0, 1 or 2 selects the odd, even or first slot. Any other mode returns false,
			// although the headerFooter node may already have been created above.
			if (footerMode){
				switch (mode)
				{
					case 0: // oddFooter
						name = "oddFooter";
						comHeaderFooter = headerFooter.oddFooter;
						break;

					case 1: // evenFooter
						name = "evenFooter";
						comHeaderFooter = headerFooter.evenFooter;
						break;

					case 2: // firstFooter
						name = "firstFooter";
						comHeaderFooter = headerFooter.firstFooter;
						break;
					
					default:
						return false;

				}

			} else {

				switch (mode)
				{
					case 0: // oddHeader
						name = "oddHeader";
						comHeaderFooter = headerFooter.oddHeader;
						break;

					case 1: // evenHeader
						name = "evenHeader";
						comHeaderFooter = headerFooter.evenHeader;
						break;

					case 2: // firstHeader
						name = "firstHeader";
						comHeaderFooter = headerFooter.firstHeader;
						break;
					
					default:
						return false;
				}
			}

			// create new to set attribute
			if (comHeaderFooter == null){

				// An empty slot gets a new child, which is appended to headerFooter's default node
				// list and stored back in the matching field so later calls reuse it.
				comHeaderFooter = new CT_COMMON_HeaderFooter();
				comHeaderFooter.SetParent(headerFooter, name);

				// SORT
				headerFooter.AppendDefaultNodeList(null, comHeaderFooter);

				if (footerMode){
					switch (mode)
					{
						case 0: // oddFooter
							headerFooter.oddFooter = comHeaderFooter;
							break;

						case 1: // evenFooter
							headerFooter.evenFooter = comHeaderFooter;
							break;

						case 2: // firstFooter
							headerFooter.firstFooter = comHeaderFooter;
							break;
						
						default:
							return false;

					}

				} else {

					switch (mode)
					{
						case 0: // oddHeader
							headerFooter.oddHeader = comHeaderFooter;
							break;

						case 1: // evenHeader
							headerFooter.evenHeader = comHeaderFooter;
							break;

						case 2: // firstHeader
							headerFooter.firstHeader = comHeaderFooter;
							break;
						
						default:
							return false;

					}

				}
			}

			// user option attribute //////////////////////////////////////////////////////
			if (addWhitespace)
			{
				// The attribute is added or removed on every call, so it always reflects the most
				// recent text.
				comHeaderFooter.LearnAttribute("xml:space", "preserve", null, false);
			}
			else 
			{
				comHeaderFooter.RemoveAttribute("xml:space");
			}

			// The text passed in newSheetName becomes the element's value.
			comHeaderFooter.nodeValue = newSheetName;

			comHeaderFooter.SetModify();
			return true;
		}


		// drawing

		internal bool SetDrawing(string r_id)
		{
			if (drawing == null){

				drawing = new CT_drawing();
				drawing.SetParent(this, "drawing");

				// SORT
				int add = SearchDefaultNodeList("legacyDrawing");
				if (add == -1){
					add = SearchDefaultNodeList("legacyDrawingHF");
				}
				if (add == -1){
					add = SearchDefaultNodeList("webPublishItems");
				}
				if (add == -1){
					add = SearchDefaultNodeList("extLst");
				}
				AppendDefaultNodeList(null, drawing, add);

			}

			// Each call replaces r:id with the given value.
			if (drawing.r_id == null)        { drawing.r_id = new XlsxBaseAttr(); }
			drawing.r_id.value = r_id;

			// SORT
			drawing.LearnAttribute("r:id", null, drawing.r_id, false);

			SetModify();
			return true;
		}
		
	} // class CT_worksheet : XlsxBase

} // namespace

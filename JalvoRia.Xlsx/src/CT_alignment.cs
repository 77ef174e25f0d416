/*
 * Reads the attributes of an alignment element into XlsxBaseAttr fields and mirrors them into an
 * AlignmentKey of enum indexes, integers and 0/1 flags. Parsing ends with TagToKey, so a freshly
 * read element has its key filled in. KeyToTag goes the other way: it rebuilds every attribute
 * value from the key and registers all ten again through LearnAttribute. The key is the state
 * shared by the two directions, so after editing alignmentKey a caller must call KeyToTag before
 * the attributes show the change.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    
	/// <summary>
	/// 指定文本的对齐方式。
	/// </summary>
	internal class CT_alignment : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr horizontal	;
		internal XlsxBaseAttr indent	;
		internal XlsxBaseAttr justifyLastLine	;
		internal XlsxBaseAttr mergeCell	;
		internal XlsxBaseAttr readingOrder	;
		internal XlsxBaseAttr relativeIndent	;
		internal XlsxBaseAttr shrinkToFit	;
		internal XlsxBaseAttr textRotation	;
		internal XlsxBaseAttr vertical	;
		internal XlsxBaseAttr wrapText	;

		/// <summary>
		/// Holds the parsed form of the attributes; members whose attribute is absent keep the
		/// values AlignmentKey starts with.
		/// </summary>
		internal AlignmentKey alignmentKey = new AlignmentKey();

		public CT_alignment()
		{
		}

		/// <summary>
		/// Parses at once, so the reader must already sit on the alignment element.
		/// </summary>
		public CT_alignment(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		/// <summary>
		/// Reads attributes only and never steps into child nodes, so the reader ends on the
		/// element node itself; the result is true in every case.
		/// </summary>
		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes == true)
			{
				int count = reader.AttributeCount;
				for (int loop = 0; loop < count; loop++)
				{
					reader.MoveToAttribute(loop);
					// Names are matched by their exact qualified text; any name not listed goes to
					// LearnAttribute with its raw value and no typed field.
					switch (reader.Name)
					{

						// c_AttributeMaker
						case "horizontal":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.horizontal, reader);
							break;

						// c_AttributeMaker
						case "indent":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.indent, reader);
							break;

						// c_AttributeMaker
						case "justifyLastLine":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.justifyLastLine, reader);
							break;

						// c_AttributeMaker
						case "mergeCell":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.mergeCell, reader);
							break;

						// c_AttributeMaker
						case "readingOrder":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.readingOrder, reader);
							break;

						// c_AttributeMaker
						case "relativeIndent":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.relativeIndent, reader);
							break;

						// c_AttributeMaker
						case "shrinkToFit":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.shrinkToFit, reader);
							break;

						// c_AttributeMaker
						case "textRotation":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.textRotation, reader);
							break;

						// c_AttributeMaker
						case "vertical":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.vertical, reader);
							break;

						// c_AttributeMaker
						case "wrapText":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.wrapText, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				// Moves the reader from the last attribute back to the element node, where the
				// caller expects it.
				reader.MoveToElement();
			}

			// Runs after every attribute has been stored, so the key sees the final value of each
			// field.
			TagToKey();

			return true;
		}

        /// <summary>
        /// Converts each attribute that passes XlsxBaseAttr.IsValid into the key; the others leave
        /// their key member as it was, and text enums go through the ST_ lookups to an index.
        /// </summary>
        internal void TagToKey()
        {
            if (XlsxBaseAttr.IsValid(horizontal))
            { this.alignmentKey.horizontal = ST_HorizontalAlignment.GetIndex(horizontal.value);}

            if (XlsxBaseAttr.IsValid(vertical))
            { this.alignmentKey.vertical = ST_VerticalAlignment.GetIndex(vertical.value);}
            
            // int.TryParse writes 0 on failure, so indent="abc" yields 0 while indent="2" yields
            // 2.
            if (XlsxBaseAttr.IsValid(indent))
            {int.TryParse(indent.value, out this.alignmentKey.indent);}

            if (XlsxBaseAttr.IsValid(textRotation))
            { int.TryParse(textRotation.value, out this.alignmentKey.textRotation);}

            // Only the exact strings "1" and "true" count as set; "0", "false", "True" or any
            // other text gives 0.
            if (XlsxBaseAttr.IsValid(wrapText))
            { this.alignmentKey.wrapText = (wrapText.value == "1" || wrapText.value == "true") ? 1 : 0;}

            if (XlsxBaseAttr.IsValid(shrinkToFit))
            { this.alignmentKey.shrinkToFit = (shrinkToFit.value == "1" || shrinkToFit.value == "true") ? 1 : 0;}

            if (XlsxBaseAttr.IsValid(mergeCell))
            { this.alignmentKey.mergeCell = (mergeCell.value == "1" || mergeCell.value == "true") ? 1 : 0;}

            if (XlsxBaseAttr.IsValid(readingOrder))
            { int.TryParse(readingOrder.value, out this.alignmentKey.readingOrder);}

            if (XlsxBaseAttr.IsValid(justifyLastLine))
            { this.alignmentKey.justifyLastLine = (justifyLastLine.value == "1" || justifyLastLine.value == "true") ? 1 : 0;}

            if (XlsxBaseAttr.IsValid(relativeIndent))
            { int.TryParse(relativeIndent.value, out this.alignmentKey.relativeIndent);}
        }

        /// <summary>
        /// Creates any attribute object that is missing, then rewrites every value from the key, so
        /// the key is the only source of what gets written.
        /// </summary>
        internal void KeyToTag()
        {
            if (horizontal == null)
            { horizontal = new XlsxBaseAttr();}

            if (vertical == null)
            { vertical = new XlsxBaseAttr();}

            if (indent == null)
            { indent = new XlsxBaseAttr();}

            if (textRotation == null)
            { textRotation = new XlsxBaseAttr();}

            if (wrapText == null)
            { wrapText = new XlsxBaseAttr();}

            if (shrinkToFit == null)
            { shrinkToFit = new XlsxBaseAttr();}

            if (mergeCell == null)
            { mergeCell = new XlsxBaseAttr();}

            if (readingOrder == null)
            { readingOrder = new XlsxBaseAttr();}

            if (justifyLastLine == null)
            { justifyLastLine = new XlsxBaseAttr();}

            if (relativeIndent == null)
            { relativeIndent = new XlsxBaseAttr();}

            // A value of 0 or less becomes an empty string: horizontal index 0 gives "", indent 3
            // gives "3", a negative textRotation gives "", and a set flag is always written as
            // "1", never "true".
            horizontal.value = (alignmentKey.horizontal > 0) ? ST_HorizontalAlignment.GetName(alignmentKey.horizontal) : "";
            vertical.value = (alignmentKey.vertical > 0) ? ST_VerticalAlignment.GetName(alignmentKey.vertical) : "";
            indent.value = (alignmentKey.indent > 0) ? alignmentKey.indent.ToString() : "";
            textRotation.value = (alignmentKey.textRotation > 0) ? alignmentKey.textRotation.ToString() : "";
            wrapText.value = (alignmentKey.wrapText != 0) ? "1" : "";
            shrinkToFit.value = (alignmentKey.shrinkToFit != 0) ? "1" : "";
            mergeCell.value = (alignmentKey.mergeCell != 0) ? "1" : "";
            readingOrder.value = (alignmentKey.readingOrder > 0) ? alignmentKey.readingOrder.ToString() : "";
            justifyLastLine.value = (alignmentKey.justifyLastLine != 0) ? "1" : "";
            relativeIndent.value = (alignmentKey.relativeIndent > 0) ? alignmentKey.relativeIndent.ToString() : "";

            // All ten attributes are passed with the true flag in this fixed order, vertical
            // before horizontal, and the empty ones are passed as well as the set ones.
            LearnAttribute("vertical", null, vertical, true, -1);
            LearnAttribute("horizontal", null, horizontal, true, -1);
            LearnAttribute("indent", null, indent, true, -1);
            LearnAttribute("textRotation", null, textRotation, true, -1);
            LearnAttribute("wrapText", null, wrapText, true, -1);
            LearnAttribute("shrinkToFit", null, shrinkToFit, true, -1);
            LearnAttribute("readingOrder", null, readingOrder, true, -1);
            LearnAttribute("mergeCell", null, mergeCell, true, -1);
            LearnAttribute("justifyLastLine", null, justifyLastLine, true, -1);
            LearnAttribute("relativeIndent", null, relativeIndent, true, -1);
        }
    }
}

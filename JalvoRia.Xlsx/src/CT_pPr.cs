/*
 * Reads a paragraph properties element and maps eleven attributes, such as algn, indent, lvl,
 * marL, marR and rtl, to their own fields. It has no typed children, so every child element is
 * passed to AppendDefaultNodeList. Dispose has no references of its own to drop and only defers to
 * the base class.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_pPr : XlsxBase
    {
        /// <summary>
        /// Each field holds the raw attribute for the schema type named in its comment; when the
        /// attribute is absent, it stays null on a node built from a reader.
        /// </summary>
        internal XlsxBaseAttr algn; // ST_TextAlignType
        internal XlsxBaseAttr defTabSz; // ST_Coordinate32
        internal XlsxBaseAttr eaLnBrk; // xsd:boolean
        internal XlsxBaseAttr fontAlgn; // ST_TextFontAlignType
        internal XlsxBaseAttr hangingPunct; // xsd:boolean
        internal XlsxBaseAttr indent; // ST_TextIndent
        internal XlsxBaseAttr latinLnBrk; // xsd:boolean
        internal XlsxBaseAttr lvl; // ST_TextIndentLevelType
        internal XlsxBaseAttr marL; // ST_TextMargin
        internal XlsxBaseAttr marR; // ST_TextMargin
        internal XlsxBaseAttr rtl; // xsd:boolean

        public CT_pPr() { }
		public CT_pPr(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
        protected override void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                if(disposing)
                {
                }
            }
            base.Dispose (disposing);
        }
        internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);
			
            if (reader.HasAttributes)
			{
                int attrCount = reader.AttributeCount;
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
                    // Matching is by exact, case-sensitive attribute name, so "RTL" would be
                    // learned as an unknown attribute.
                    switch(reader.Name)
					{
						case "algn":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref algn, reader);
                            break;
						case "defTabSz":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref defTabSz, reader);
                            break;
						case "eaLnBrk":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref eaLnBrk, reader);
                            break;
						case "fontAlgn":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fontAlgn, reader);
                            break;
						case "hangingPunct":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref hangingPunct, reader);
                            break;
						case "indent":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref indent, reader);
                            break;
						case "latinLnBrk":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref latinLnBrk, reader);
                            break;
						case "lvl":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref lvl, reader);
                            break;
						case "marL":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref marL, reader);
                            break;
						case "marR":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref marR, reader);
                            break;
						case "rtl":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rtl, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while(reader.Read())
				{
					if(reader.NodeType == XmlNodeType.EndElement) break;
					if(reader.NodeType != XmlNodeType.Element)  continue;
					switch(reader.Name)
					{
						// The switch has only a default branch, so every child element goes to the
						// generic node list, whatever its name.
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			// Returns true on every path that completes.
			return true;
		}
    }
}

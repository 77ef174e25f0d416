/*
 * Parses a styles element from an XmlReader into typed child nodes and writes it back without
 * changes of its own. Fonts, number formats, fills, borders, both xf lists, cell styles, dxfs,
 * colors, table styles and extLst each go into their own field. Any other child element is kept
 * through the default node list. The constructor records the strict flag, attaches the node to its
 * parent and parses straight away. CreateNumFmts can later insert a new numFmts node and mark this
 * node modified.
 */
using System.Xml;


namespace JalvoRia.Xlsx
{
	internal class CT_styleSheet : XlsxBase
	{

		// raw data
		internal CT_borders borders;
		internal CT_cellStyles cellStyles;
		internal CT_cellXfs cellStyleXfs;
		internal CT_cellXfs cellXfs;
		internal CT_colors colors;
		internal CT_dxfs dxfs;
		internal CT_fills fills;
		internal CT_fonts fonts;
		internal CT_numFmts numFmts;
		internal CT_tableStyles tableStyles;
		internal CT_STYLE_extLst extLst;
		/// <summary>
		/// Set only by the reading constructor; the parameterless constructor leaves it false.
		/// </summary>
		internal bool isStrict;


		public CT_styleSheet()
		{
		}

		public CT_styleSheet(XmlReader reader, XlsxBase parent, bool isStrict)
		{
            this.isStrict = isStrict;
			SetParent(parent, null);
			GetElementData(reader);
		}


		/// <summary>
		/// Child references are dropped only on the first explicit dispose; base.Dispose runs on
		/// every call.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed){

				if (disposing){
					borders = null;
					cellStyles = null;
					cellStyleXfs = null;
					cellXfs = null;
					colors = null;
					dxfs = null;
					fills = null;
					fonts = null;
					numFmts = null;
					tableStyles = null;
					extLst = null;
				}
			}

			base.Dispose (disposing);
		}


		internal override bool GetElementData(XmlReader reader)
		{
			// Attributes are recorded through LearnAttribute, and MoveToElement then returns the
			// reader to the element itself, so the IsEmptyElement test and the Read loop work on
			// the element rather than its last attribute.
			SetOriginalNodeName(reader);

			if (reader.HasAttributes){

				int attributeCount = reader.AttributeCount;
				for (int i = 0; i < attributeCount; i++){

					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}

				reader.MoveToElement();
			}

			// A self-closing element has no children, so the method returns before Read; reading
			// here would consume the following sibling.
			if (reader.IsEmptyElement){
				return true;
			}

			while (reader.Read()){

				if (reader.NodeType == XmlNodeType.EndElement){
					break;
				}

				if (reader.NodeType == XmlNodeType.Element){

					switch (reader.Name){

						case "fonts":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_fonts>(ref fonts, reader);
							break;

						case "numFmts":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_numFmts>(ref numFmts, reader);
							break;

						case "fills":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_fills>(ref fills, reader);
							break;

						case "borders":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_borders>(ref borders, reader);
							break;

						case "cellStyleXfs":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cellXfs>(ref cellStyleXfs, reader);
							break;

						case "cellXfs":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cellXfs>(ref cellXfs, reader);
							break;

						case "cellStyles":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_cellStyles>(ref cellStyles, reader);
							break;

						case "dxfs":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_dxfs>(ref dxfs, reader);
							break;

						case "colors":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_colors>(ref colors, reader);
							break;

						case "tableStyles":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_tableStyles>(ref tableStyles, reader);
							break;

						case "extLst":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_STYLE_extLst>(ref extLst, reader);
							break;

						default:
							// Unrecognised child elements are stored through AppendDefaultNodeList
							// rather than dropped.
							AppendDefaultNodeList(reader);
							break;

					} // switch (reader.Name)
				}
			} // while (reader.Read())

			return true;
		}


		internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{
			// no modification
			return SetDefaultElementData(entry, xml, namespaceURI);

		}


		// CT_style ( style api )

		internal CT_numFmts CreateNumFmts()
		{
			// When numFmts already exists this returns null, not the existing node, so callers
			// must treat null as already present; otherwise the new node is inserted at index 0 of
			// the default node list and the node is marked modified.
			if (numFmts != null){
				return null;
			}

			CT_numFmts newNode = new CT_numFmts();

			newNode.SetParent(this, "numFmts");
			AppendDefaultNodeList(null, newNode, 0);

			SetModify();
			return newNode;
		}

	} // class CT_styleSheet
}

/*
 * Parses one worksheet extension element from an XmlReader into up to three child objects:
 * sparkline groups, data validations and a compatibility extension. The reading constructor sets
 * the parent first and then reads the element in one pass. Attributes are recorded through
 * LearnAttribute. Child elements are routed by their qualified name, and any element that is not
 * recognised is kept through AppendDefaultNodeList.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_SHEET_ext : XlsxBase
	{
		internal CT_sparklineGroups sparklineGroups;
		internal CT_dataValidations dataValidations;
		internal CT_compatExt conpatExt;

		// Constructors
		public CT_SHEET_ext()
		{
		}
		public CT_SHEET_ext(XmlReader reader, XlsxBase parent)
		{
			// The parent is set before reading, so it is already in place while GetElementData
			// builds the child objects.
			SetParent(parent, null);
			GetElementData(reader);
		}

		/// <summary>
		/// References are dropped only when disposing is true and the object is not already
		/// disposed. The child objects themselves are not disposed here, and the base Dispose runs
		/// in every case.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
					sparklineGroups = null;
					dataValidations = null;
					conpatExt = null;
				}
			}
			base.Dispose(disposing);
		}


		//<element name="ext" minOccurs="1" maxOccurs="unbounded">
		//	<complexType>
		//		<sequence>
		//			<element name="sparklineGroups" type="CT_sparklineGroups" minOccurs="1" maxOccurs="unbounded"/>
		//			<element name="dataValidations" type="CT_dataValidations" minOccurs="1" maxOccurs="unbounded"/>
		//			<element name="compatExt" type="CT_compatExt" minOccurs="1" maxOccurs="unbounded"/>
		//		</sequence>
		//	</complexType>
		//</element>
		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, j = 0; j < i; j++)
				{
					reader.MoveToAttribute(j);
					LearnAttribute(reader.Name, reader.Value);
				}
				// Moves the reader from the last attribute back to the element node, so the
				// IsEmptyElement check below describes the element itself.
				reader.MoveToElement();
			}

			// A self-closing element has no end tag, so reading further here would consume the
			// parent's following nodes.
			if (reader.IsEmptyElement)
				return true;

			while (reader.Read())
			{
				// Stops at the first end tag reached at this level. Each child parser in these
				// files leaves the reader on its own end tag, so nested end tags are not seen
				// here.
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				if (reader.NodeType == XmlNodeType.Text ||
					reader.NodeType == XmlNodeType.Whitespace ||
					reader.NodeType == XmlNodeType.SignificantWhitespace)
				{
					// Every text or whitespace node overwrites nodeValue, so only the last one
					// read is kept.
					nodeValue = reader.Value;
				}
				else
				if (reader.NodeType == XmlNodeType.Element)
				{
					// Matching uses the qualified name, so the x14- or a14-prefixed form and the
					// unprefixed form reach the same field. A name with any other prefix falls to
					// the default branch.
					switch (reader.Name)
					{
					case "x14:sparklineGroups":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref sparklineGroups, reader);
						break;

					case "sparklineGroups":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref sparklineGroups, reader);
						break;

					case "x14:dataValidations":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref dataValidations, reader);
						break;

					case "dataValidations":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref dataValidations, reader);
						break;

					case "a14:compatExt":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref conpatExt, reader);
						break;

					case "compatExt":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref conpatExt, reader);
						break;

					default:
						AppendDefaultNodeList(reader);
						break;
					}
				}
			}
			return true;

		}
	}
}

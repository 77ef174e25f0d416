/*
 * Reads a sqref element as text into nodeValue, in the same way as the formula element. Attributes
 * are learned, nested elements are kept, and the first end tag ends the read.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_xm_sqref : XlsxBase
	{

		// Constructors
		public CT_xm_sqref()
		{
		}
		public CT_xm_sqref(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="sqref" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<simpleContent>
		//			<extension base="ST_Ref">
		//			</extension>
		//		</simpleContent>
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
				reader.MoveToElement();
			}

			// A self-closing sqref element returns at once, and this method leaves nodeValue
			// unassigned.
			if (reader.IsEmptyElement)
				return true;

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				// Text, Whitespace and SignificantWhitespace nodes all overwrite nodeValue, so
				// only the last such node before the end tag is kept.
				if (reader.NodeType == XmlNodeType.Text ||
					reader.NodeType == XmlNodeType.Whitespace ||
					reader.NodeType == XmlNodeType.SignificantWhitespace)
				{
					nodeValue = reader.Value;
				}
				else
				if (reader.NodeType == XmlNodeType.Element)
				{
					AppendDefaultNodeList(reader);
				}
			}
			return true;

		}
	}
}

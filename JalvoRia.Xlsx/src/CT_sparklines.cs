/*
 * Parses the sparklines list, building each sparkline child as a CT_sparkline through
 * GET_ELEMNTDATA_MACRO_CHILD_ARRAY, with or without the x14 prefix. Attributes go to
 * LearnAttribute, and children that are not recognised go to AppendDefaultNodeList.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_sparklines : XlsxBase
	{
		internal CT_sparkline sparkline;

		// Constructors
		public CT_sparklines()
		{
		}
		public CT_sparklines(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="sparklines" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<sequence>
		//			<element name="sparkline" type="CT_sparkline" minOccurs="1" maxOccurs="unbounded"/>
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
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement)
				return true;

			// Each CT_sparkline read leaves the reader on that sparkline's end tag, as its own
			// GetElementData does. The first end tag seen here is therefore this list's own.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
					// Repeating children take the array path, with the element type given as the
					// type argument.
					case "x14:sparkline":
						GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_sparkline>(reader);
						break;

					case "sparkline":
						GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_sparkline>(reader);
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

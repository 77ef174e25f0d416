/*
 * Parses the sparklineGroups container. Each repeating sparklineGroup child is built as a
 * CT_sparklineGroup through GET_ELEMNTDATA_MACRO_CHILD_ARRAY. Both the prefixed and the unprefixed
 * name are accepted, and any other child goes to AppendDefaultNodeList.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_sparklineGroups : XlsxBase
	{
		internal CT_sparklineGroup sparklineGroup;

		// Constructors
		public CT_sparklineGroups()
		{
		}
		public CT_sparklineGroups(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="sparklineGroups" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<sequence>
		//			<element name="sparklineGroup" type="CT_sparklineGroup" minOccurs="1" maxOccurs="unbounded"/>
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

			// A self-closing container returns at once, with no groups read.
			if (reader.IsEmptyElement)
				return true;

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
					// Both spellings take the array path, so any number of groups is accepted.
					case "x14:sparklineGroup":
						GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_sparklineGroup>(reader);
						break;
					case "sparklineGroup":
						GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_sparklineGroup>(reader);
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

/*
 * Parses one sparklineGroup, putting its sparklines child into a field whether or not that child
 * carries the x14 prefix. None of the group's attributes is mapped to a field: all of them go to
 * LearnAttribute, and other children go to AppendDefaultNodeList.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_sparklineGroup : XlsxBase
	{
		internal CT_sparklines sparklines;

		// Constructors
		public CT_sparklineGroup()
		{
		}
		public CT_sparklineGroup(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="sparklineGroup" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<sequence>
		//			<element name="sparklines" type="CT_sparklines" minOccurs="1" maxOccurs="1"/>
		//		</sequence>
		//	</complexType>
		//</element>
		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			// Every attribute of the group is stored in the generic way, with no handling by name.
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

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
					// x14:sparklines and sparklines both feed the same field.
					case "x14:sparklines":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref sparklines, reader);
						break;
					case "sparklines":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref sparklines, reader);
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

/*
 * Parses one sparkline, taking its formula child and its sqref child into typed fields. The xm
 * prefix is optional on both names. Attributes are learned, and other children are kept through
 * AppendDefaultNodeList.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_sparkline : XlsxBase
	{
		internal CT_xm_f xm_f;
		internal CT_xm_sqref xm_sqref;

		// Constructors
		public CT_sparkline()
		{
		}
		public CT_sparkline(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="impl" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<sequence>
		//			<element name="f" type="CT_xm_f" minOccurs="1" maxOccurs="unbounded"/>
		//			<element name="sqref" type="CT_xm_sqref" minOccurs="1" maxOccurs="unbounded"/>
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

			// Text directly inside the sparkline is never read; only child elements are acted on
			// before the end tag stops the loop.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				if (reader.NodeType == XmlNodeType.Element)
				{
					// The prefixed and unprefixed forms share a field, so either spelling fills
					// xm_f or xm_sqref through the same call.
					switch (reader.Name)
					{
					case "xm:f":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref xm_f, reader);
						break;
					case "xm:sqref":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref xm_sqref, reader);
						break;

					case "f":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref xm_f, reader);
						break;
					case "sqref":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref xm_sqref, reader);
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

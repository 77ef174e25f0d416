/*
 * Reads a drawing reference element. Its r:id attribute is kept in a field, other attributes are
 * learned, and any element content is skipped.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_drawing : XlsxBase
	{
		internal XlsxBaseAttr r_id;

		// Constructors
		public CT_drawing()
		{
		}
		public CT_drawing(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="drawing" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<attribute ref="r:id" use="required"/>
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
					var name = reader.Name;
					switch (name)
					{
					// The match is on the literal qualified name, so the id is recognised only
					// when its prefix is r.
					case "r:id":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r_id, reader);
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
				// Reads until an end tag at the starting depth. For example, if the element is at
				// depth 2, a nested end tag at depth 3 does not stop the loop. All content is
				// therefore discarded, and the reader ends on the drawing's own end tag.
				int depth = reader.Depth;
				while (reader.Read() && !(reader.NodeType == XmlNodeType.EndElement && reader.Depth == depth))
				{
				}
			}
			return true;
		}
	}
}

/*
 * Parses a worksheet extLst. Children named ext or a:ext go into a single CT_SHEET_ext field, and
 * other children are kept through AppendDefaultNodeList. Text content is not read.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_extLst : XlsxBase
	{
		/// <summary>
		/// One field serves both ext and a:ext, and every ext occurrence is passed to this same
		/// field.
		/// </summary>
		internal CT_SHEET_ext ext;

		// Constructors
		public CT_extLst()
		{
		}
		public CT_extLst(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="extLst" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<sequence>
		//			<element name="ext" type="CT_SHEET_ext" minOccurs="1" maxOccurs="unbounded"/>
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

			// The loop ends on this element's end tag. This relies on each ext parser stopping on
			// its own end tag.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
					case "ext":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref ext, reader);
						break;
					case "a:ext":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref ext, reader);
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

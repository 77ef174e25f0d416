/*
 * Parses an x14 slicerStyles element without interpreting its contents. Every child element goes
 * to AppendDefaultNodeList, every attribute except the x14 namespace declaration goes to
 * LearnAttribute, and the last text node goes to nodeValue.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_slicerStyles : XlsxBase
	{

		// Constructors
		public CT_slicerStyles()
		{
		}
		public CT_slicerStyles(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		/// <summary>
		/// Releases nothing of its own and passes straight on to the base Dispose.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
				}
			}
			base.Dispose(disposing);
		}

		//<element ref="x14:slicerStyles" minOccurs="1" maxOccurs="1"/>
		//x14:
		//<element name="slicerStyles" type="CT_slicerStyles">
		//	<complexType>
		//		<sequence>
		//			<element ref="x14:slicerStyle" minOccurs="0" maxOccurs="unbounded"/>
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
					var name = reader.Name;
					switch (name)
					{
					// The xmlns:x14 declaration is dropped rather than learned, so it is not kept
					// with the other attributes.
					case "xmlns:x14":
						break;
					default:
						LearnAttribute(reader.Name, reader.Value);
						break;
					}
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement)
				return true;

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				// The last Text or SignificantWhitespace node read is kept in nodeValue; plain
				// Whitespace is ignored.
				if (reader.NodeType == XmlNodeType.Text ||
					reader.NodeType == XmlNodeType.SignificantWhitespace)
				{
					nodeValue = reader.Value;
				}
				else
				if (reader.NodeType == XmlNodeType.Element)
				{
					var name = reader.Name;
					// The switch has only a default branch, so every child, whether or not it is a
					// slicerStyle, is kept the same way.
					switch (name)
					{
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

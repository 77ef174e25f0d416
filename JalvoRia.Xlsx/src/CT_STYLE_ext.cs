/*
 * Parses one style-sheet extension element. The x14:slicerStyles and x15:timelineStyles children
 * are routed into their fields, and every other child is kept through AppendDefaultNodeList. Both
 * fields start out as empty instances, so they hold objects even when the element lacks those
 * children.
 */
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_STYLE_ext : XlsxBase
	{
		/// <summary>
		/// Initialised at construction, so the field holds an object before any parsing takes
		/// place.
		/// </summary>
		internal CT_slicerStyles slicerStyles = new CT_slicerStyles();
		internal CT_timelineStyles timelineStyles = new CT_timelineStyles();

		// Constructors
		public CT_STYLE_ext()
		{
		}
		public CT_STYLE_ext(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
					// Each child is disposed before its reference is dropped, whereas the sheet
					// extension only clears its references.
					slicerStyles.Dispose(); slicerStyles = null;
					timelineStyles.Dispose(); timelineStyles = null;
				}
			}
			base.Dispose(disposing);
		}

		//<element name="ext" minOccurs="1" maxOccurs="unbounded">
		//	<complexType>
		//		<sequence>
		//			<element name="slicerStyles" type="CT_slicerStyles" minOccurs="1" maxOccurs="unbounded"/>
		//			<element name="timelineStyles" type="CT_timelineStyles" minOccurs="1" maxOccurs="unbounded"/>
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

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;

				// Only Text and SignificantWhitespace nodes update nodeValue. Plain Whitespace
				// between child elements leaves it unchanged.
				if (reader.NodeType == XmlNodeType.Text ||
					reader.NodeType == XmlNodeType.SignificantWhitespace)
				{
					nodeValue = reader.Value;
				}
				else
				if (reader.NodeType == XmlNodeType.Element)
				{
					// Only the prefixed names are matched here, so an unprefixed slicerStyles or
					// timelineStyles element goes to the default list.
					switch (reader.Name)
					{
					case "x14:slicerStyles":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref slicerStyles, reader);
						break;
					case "x15:timelineStyles":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref timelineStyles, reader);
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

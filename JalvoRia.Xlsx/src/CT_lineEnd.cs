/*
 * Reads a line end element, keeping its type, w and len attributes in fields and any other
 * attribute as a learned one; content inside the element is not read.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// a:headEnd / a:tailEnd (CT_LineEndProperties)
	/// </summary>
	internal class CT_lineEnd : XlsxBase
	{
		/// <summary>
		/// These fields hold the attribute text as read; CT_ln.CreateLineEnd sets them for new line
		/// ends.
		/// </summary>
		internal XlsxBaseAttr type; // ST_LineEndType
		internal XlsxBaseAttr w; // ST_LineEndWidth
		internal XlsxBaseAttr len; // ST_LineEndLength

		public CT_lineEnd() { }
		public CT_lineEnd(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int attrCount = reader.AttributeCount;
				for (int i = 0; i < attrCount; ++i)
				{
					reader.MoveToAttribute(i);
					switch (reader.Name)
					{
						case "type":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref type, reader);
							break;
						case "w":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref w, reader);
							break;
						case "len":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref len, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}
			return true;
		}
	}
}

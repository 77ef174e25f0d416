/*
 * Represents one page break. After reading its attributes, it parses id into internalId, the
 * number that CT_colBreaks sorts and searches by. Child elements are kept as default nodes.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// brk（改ページ 1 つ。id は新しいページの先頭の行・列番号）
	/// </summary>
	internal class CT_brk : XlsxBase
	{
		internal XlsxBaseAttr id;
		internal XlsxBaseAttr man;

		/// <summary>
		/// Numeric form of id used for ordering; 0 when id is missing or not an integer.
		/// </summary>
		internal int internalId;

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int count = reader.AttributeCount;
				for (int i = 0; i < count; i++)
				{
					reader.MoveToAttribute(i);
					switch (reader.Name)
					{
						case "id":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref id, reader);
							break;
						case "man":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref man, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}

			// Reset first so that a missing id yields 0. A failed int.TryParse also leaves 0.
			internalId = 0;
			if (XlsxBaseAttr.IsValid(id))
			{
				int.TryParse(id.value, out internalId);
			}

			if (reader.IsEmptyElement)
			{
				return true;
			}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{
					break;
				}
				if (reader.NodeType == XmlNodeType.Element)
				{
					AppendDefaultNodeList(reader);
				}
			}
			return true;
		}
	}
}

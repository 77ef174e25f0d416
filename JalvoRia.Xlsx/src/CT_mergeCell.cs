/*
 * Holds one merged range. The ref attribute is kept as text, and SetRef parses it into the corner
 * numbers rsx, rsy, rex and rey. CT_mergeCells uses those corners for overlap tests and address
 * shifts, and it calls SetRef again after every change it makes to ref. Unknown attributes and
 * child elements are kept for writing back.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// mergeCell（結合したセル範囲 1 つ）
	/// </summary>
	internal class CT_mergeCell : XlsxBase
	{
		internal XlsxBaseAttr reference;

		/// <summary>
		/// These are the corners parsed from ref. An rsx of -1 marks a missing or unreadable ref.
		/// </summary>
		internal int rsx = -1;
		internal int rsy = -1;
		internal int rex = -1;
		internal int rey = -1;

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
						case "ref":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref reference, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}
			// Parsing runs before the children loop, so the corners are ready even for an empty
			// element.
			SetRef();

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

		// ref から範囲を取り出す
		internal void SetRef()
		{
			int sflg = 0;
			int eflg = 0;
			// All four corners are reset first. On failure only rsx is forced back to -1, and rsx
			// is the value that callers test.
			rsx = rsy = rex = rey = -1;
			if (!XlsxBaseAttr.IsValid(reference) ||
				!XlsxShared.A1toXYW(reference.value, ref rsx, ref rsy, ref rex, ref rey, ref sflg, ref eflg))
			{
				rsx = -1;
			}
		}
	}
}

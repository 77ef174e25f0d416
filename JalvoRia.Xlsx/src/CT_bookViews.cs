/*
 * Parses a bookViews element. Every attribute is kept through LearnAttribute. Each workbookView
 * child is parsed as a CT_workbookView into the child array, and any other child element is kept
 * as a default node.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// bookViews（workbookView の一覧）
	/// </summary>
	internal class CT_bookViews : XlsxBase
	{
		public CT_bookViews()
		{
		}

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int n = reader.AttributeCount;
				for (int i = 0; i < n; i++)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}
				reader.MoveToElement();
			}

			// An empty element has no separate end tag, so reading on from here would consume
			// nodes that belong after this element.
			if (reader.IsEmptyElement)
			{
				return true;
			}

			// The loop ends at the first EndElement it meets; only Element nodes are dispatched,
			// and text or whitespace nodes are skipped.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{
					break;
				}
				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "workbookView":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_workbookView>(reader);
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

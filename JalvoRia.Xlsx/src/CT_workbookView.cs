/*
 * Reads the workbook window element. It holds activeTab and firstSheet in their own attribute
 * fields so they can be read or changed directly, while every other attribute and every child
 * element is kept generically for writing back.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// workbookView（ブックのウィンドウ：選択シート activeTab、先頭に見えるシート firstSheet）
	/// </summary>
	internal class CT_workbookView : XlsxBase
	{
		internal XlsxBaseAttr activeTab;
		internal XlsxBaseAttr firstSheet;

		public CT_workbookView()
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
					switch (reader.Name)
					{
						case "activeTab":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref activeTab, reader);
							break;
						case "firstSheet":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref firstSheet, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}

			// An empty element has no children, so the reader is left on the start tag and the
			// read loop is skipped.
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

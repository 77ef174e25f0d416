/*
 * Keeps the workbook properties element exactly as read. Every attribute is learned generically
 * and every child element goes to the default node list, so nothing is interpreted and all of it
 * can be written back.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// workbookPr（ブックのプロパティ）属性・子要素はそのまま保持して書き戻す
	/// </summary>
	internal class CT_workbookPr : XlsxBase
	{
		public CT_workbookPr()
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

/*
 * Reads one text list style element so it can be written back unchanged. Every attribute goes
 * through LearnAttribute and every child element is stored whole through AppendDefaultNodeList; no
 * field of its own is kept.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// a:lstStyle (CT_TextListStyle)
	/// 子要素 (a:defPPr, a:lvl1pPr .. a:lvl9pPr, a:extLst) はそのまま保持して書き戻す
	/// </summary>
	internal class CT_lstStyle : XlsxBase
	{
		public CT_lstStyle() { }
		public CT_lstStyle(XmlReader reader, XlsxBase parent)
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
					LearnAttribute(reader.Name, reader.Value);
				}
				reader.MoveToElement();
			}
			// An empty element has no end tag, so reading on would step past it and swallow the
			// nodes that follow it.
			if (!reader.IsEmptyElement)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement) break;
					if (reader.NodeType != XmlNodeType.Element) continue;
					this.AppendDefaultNodeList(reader);
				}
			}
			return true;
		}
	}
}

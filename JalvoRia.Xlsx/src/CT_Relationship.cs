/*
 * Parses one Relationship element: its four known attributes go into their fields, any other
 * attribute goes through LearnAttribute, and child elements go through AppendDefaultNodeList.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// Relationship（.rels の一件：Id、Type、Target、TargetMode）
	/// </summary>
	internal class CT_Relationship : XlsxBase
	{
		internal XlsxBaseAttr Id;
		internal XlsxBaseAttr Type;
		internal XlsxBaseAttr Target;
		internal XlsxBaseAttr TargetMode;

		internal XmlsEntry xmlsEntry;		// Target のエントリ（読み込み・コピー時に呼び出し側が設定）

		public CT_Relationship()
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
						case "Id":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref Id, reader);
							break;
						case "Type":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref Type, reader);
							break;
						case "Target":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref Target, reader);
							break;
						case "TargetMode":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref TargetMode, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				// The reader must return to the element before IsEmptyElement is checked or
				// reading goes on, since it still sits on the last attribute.
				reader.MoveToElement();
			}

			// A self-closing element has no content, and reading on would consume the following
			// siblings.
			if (reader.IsEmptyElement)
			{
				return true;
			}

			// The first end tag ends the loop, so each child handler must leave the reader on its
			// child's last node.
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

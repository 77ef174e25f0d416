/*
 * Reads one hyperlink element, keeping its ref attribute in reference and its r:id attribute in
 * r_id. Other attributes and any child elements are kept as learned or default nodes.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// hyperlink（セル範囲のハイパーリンク 1 つ。外部リンクの先は r:id の関係に持つ）
	/// </summary>
	internal class CT_hyperlink : XlsxBase
	{
		internal XlsxBaseAttr reference;
		internal XlsxBaseAttr r_id;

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
							// reference holds the cell range text that CT_hyperlinks.ChangeAddress
							// parses and rewrites.
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref reference, reader);
							break;
						case "r:id":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r_id, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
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

/*
 * Parses calcPr. It keeps fullCalcOnLoad as a typed attribute, learns every other attribute
 * unchanged, and stores any child elements as default nodes.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// calcPr（計算のプロパティ）
	/// </summary>
	internal class CT_calcPr : XlsxBase
	{
		internal XlsxBaseAttr fullCalcOnLoad;

		public CT_calcPr()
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
						case "fullCalcOnLoad":
							// Kept as a typed field so that other code can read or change it
							// directly.
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fullCalcOnLoad, reader);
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

/*
 * Reads the sheet-wide row and column defaults. defaultRowHeight, defaultColWidth, customHeight
 * and zeroHeight are kept as named attributes, and other attributes and child elements are passed
 * through unchanged for writing back.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// sheetFormatPr（シートの既定の行の高さ・列幅）
	/// </summary>
	internal class CT_sheetFormatPr : XlsxBase
	{
		// 既定値を書き込めるよう、高さと幅は常に持つ
		internal XlsxBaseAttr defaultRowHeight = new XlsxBaseAttr();
		internal XlsxBaseAttr defaultColWidth = new XlsxBaseAttr();
		/// <summary>
		/// customHeight and zeroHeight stay null when the file lacks them, unlike the two defaults
		/// above.
		/// </summary>
		internal XlsxBaseAttr customHeight;
		internal XlsxBaseAttr zeroHeight;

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
						case "defaultRowHeight":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref defaultRowHeight, reader);
							break;
						case "defaultColWidth":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref defaultColWidth, reader);
							break;
						case "customHeight":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref customHeight, reader);
							break;
						case "zeroHeight":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref zeroHeight, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}

			// An empty element ends here, so Read does not step into the nodes that follow it.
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

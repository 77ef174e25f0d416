/*
 * Parses an indexedColors element into a list of rgbColor children and passes any other child
 * element to AppendDefaultNodeList; attributes are not read. CT_themeColors reuses this parsing
 * unchanged.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    
	/// <summary>
	/// 预定义的调色板颜色列表。
	/// </summary>
	internal class CT_indexedColors : XlsxBase
	{
        public CT_indexedColors()
		{
		}

        public CT_indexedColors(XmlReader reader, XlsxBase parent)
		{
            this.SetParent(parent);
            this.GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);


			// A self-closing element has no end tag, so returning here keeps the loop from reading
			// past it.
			if (reader.IsEmptyElement == true)
			{ return true;}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{ break;}

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						// c_ChildNode_ListMaker
						case "rgbColor":	// e_CT_rgbColor
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_rgbColor>(reader);
							break;

						// c_ChildNode_AnyMaker
						default:
							this.AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}

			return true;
		}
    }
}

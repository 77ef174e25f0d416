/*
 * Parses a colors element, keeping its indexedColors, mruColors and themeColors children in typed
 * fields and sending any other child element to AppendDefaultNodeList. It reads no attributes and
 * returns true in every case.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    
	/// <summary>
	/// 组成此工作簿的颜色方案，包括索引颜色、最近使用的颜色和主题颜色。
	/// </summary>
	internal class CT_colors : XlsxBase
	{
		// c_ChildNodeMember
		internal CT_indexedColors indexedColors;
		internal CT_mruColors mruColors;
		internal CT_themeColors themeColors;

        public CT_colors()
		{
		}

        public CT_colors(XmlReader reader, XlsxBase parent)
		{
            this.SetParent(parent);
            this.GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);


			// A self-closing colors element has no end tag, so reading on would walk into the
			// following siblings.
			if (reader.IsEmptyElement == true)
			{ return true;}

			while (reader.Read())
			{
				// The first end tag met here ends the loop, so this relies on each child handler
				// consuming its own subtree.
				if (reader.NodeType == XmlNodeType.EndElement)
				{ break;}

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						// c_ChildNodeMaker
						case "indexedColors":	// ㋒CT_indexedColors
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_indexedColors>(ref this.indexedColors, reader);
							break;

						// c_ChildNodeMaker
						case "mruColors":	// ㋒CT_mruColors
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_mruColors>(ref this.mruColors, reader);
							break;

						// c_ChildNodeMaker
						case "themeColors":	// ㋒CT_themeColors
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_themeColors>(ref this.themeColors, reader);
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

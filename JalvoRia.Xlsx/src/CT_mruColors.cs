/*
 * Parses an mruColors element into a list of color children through
 * GET_ELEMNTDATA_MACRO_CHILD_ARRAY; other child elements go to AppendDefaultNodeList, and
 * attributes are not read.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    
	/// <summary>
	/// 用作颜色选择器一部分的最近使用的颜色列表。
	/// </summary>
	internal class CT_mruColors : XlsxBase
	{
        public CT_mruColors()
		{
		}

        public CT_mruColors(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			this.GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);


			if (reader.IsEmptyElement == true)
			{ return true;}

			// Ends at the first end tag met at this level, which is the mruColors end tag as long
			// as each child consumes its own subtree.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{ break;}

				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						// c_ChildNode_ListMaker
						case "color":	// e_CT_color
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_color>(reader);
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

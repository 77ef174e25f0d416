/*
 * Reads the phonetic settings element. fontId is kept as a named attribute, and every other
 * attribute and child element is kept as it stands so the element can be written back unchanged.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// ふりがなの設定（fontId, type, alignment）
	/// </summary>
	internal class CT_phoneticPr : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr fontId;

		public CT_phoneticPr()
		{
		}

		public CT_phoneticPr(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes == true)
			{
				int count = reader.AttributeCount;
				for (int loop = 0; loop < count; loop++)
				{
					reader.MoveToAttribute(loop);
					switch (reader.Name)
					{
						// c_AttributeMaker
						case "fontId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.fontId, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

			// Returning here matters for an empty element: Read would otherwise step past it and
			// take in the following nodes as children.
			if (reader.IsEmptyElement == true)
			{ return true;}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{ break;}

				if (reader.NodeType == XmlNodeType.Element)
				{ this.AppendDefaultNodeList(reader, null, -1, false);}
			}

			return true;
		}
	}
}

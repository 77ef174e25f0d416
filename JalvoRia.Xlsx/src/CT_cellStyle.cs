/*
 * Parses one cellStyle entry. The name and xfId attributes are typed, others are learned as read,
 * and child elements are kept. xfId is then turned into internalxfId for numeric use.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// セルスタイル（cellStyles/cellStyle：名前と cellStyleXfs の番号）
	/// </summary>
	internal class CT_cellStyle : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr name;
		internal XlsxBaseAttr xfId;

		/// <summary>
		/// Numeric xfId; it stays 0 when xfId is missing.
		/// </summary>
		internal int internalxfId;

		public CT_cellStyle()
		{
		}

		/// <summary>
		/// The parent is set before parsing, as in the other element classes.
		/// </summary>
		public CT_cellStyle(XmlReader reader, XlsxBase parent)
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
						case "name":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.name, reader);
							break;

						// c_AttributeMaker
						case "xfId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.xfId, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement == false)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement)
					{ break;}

					if (reader.NodeType == XmlNodeType.Element)
					{ this.AppendDefaultNodeList(reader, null, -1, false);}
				}
			}

			// Done after the child loop. If xfId exists but is not an integer, int.TryParse sets
			// internalxfId to 0.
			if (XlsxBaseAttr.IsValid(xfId))
			{ int.TryParse(xfId.value, out this.internalxfId);}

			return true;
		}
	}
}

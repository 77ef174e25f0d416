/*
 * Parses a dxfs element: its count attribute, a list of dxf children added through
 * GET_ELEMNTDATA_MACRO_CHILD_ARRAY, and any other child through AppendDefaultNodeList. On save, if
 * the node is marked modified, SetElementData sets count to the actual number of main children and
 * then writes through SetDefaultElementData.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 使用的差异点样式的集合。
	/// </summary>
	internal class CT_dxfs : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr count;

		// c_ChildNodeMember
		internal CT_dxf dxf;

		public CT_dxfs()
		{
		}

		public CT_dxfs(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposed == false)
			{
				if (disposing == true)
				{
					// c_DisposeMember
					this.dxf = null;
				}
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes == true)
			{
				// This local count is the attribute total and hides the count field; the field is
				// set only in the "count" case.
				int count = reader.AttributeCount;
				for (int loop = 0; loop < count; loop++)
				{
					reader.MoveToAttribute(loop);
					switch (reader.Name)
					{

						// c_AttributeMaker
						case "count":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.count, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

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

						case "dxf":	// e_CT_dxf
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_dxf>(reader);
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

		/// <summary>
		/// An unmodified node keeps the count read from the file; after a change, three dxf
		/// children write count="3".
		/// </summary>
		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{
			if (modify == true)
			{
				if (count == null)
				{ count = new XlsxBaseAttr(); }
				count.value = GetMainChildCount().ToString();
			}

			return SetDefaultElementData(xml, namespaceURI);
		}
	}
}

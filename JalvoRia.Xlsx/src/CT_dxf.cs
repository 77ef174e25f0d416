/*
 * Parses a dxf element into up to six typed children: alignment, border, fill, font, numFmt and
 * protection. Each is built through GET_ELEMNTDATA_MACRO_CHILD_NODE, and unknown children go to
 * AppendDefaultNodeList. Dispose drops the references to those children before the base class runs
 * its own disposal.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 使用差异点样式。
	/// </summary>
	internal class CT_dxf : XlsxBase
	{
		// c_ChildNodeMember
		internal CT_alignment alignment;
		internal CT_border border;
		internal CT_fill fill;
		internal CT_font font;
		internal CT_numFmt numFmt;
		internal CT_protection protection;

		public CT_dxf()
		{
		}

		public CT_dxf(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		/// <summary>
		/// The fields are cleared only on the first call with disposing true; base.Dispose runs on
		/// every path, including calls with disposing false.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposed == false)
			{
				if (disposing == true)
				{
					// c_DisposeMember
					this.alignment = null;
					this.border = null;
					this.fill = null;
					this.font = null;
					this.numFmt = null;
					this.protection = null;
				}
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);


			// An empty dxf has no children to read and no end tag to stop at.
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
						// c_ChildNodeMaker
						case "alignment":	// ㋒CT_alignment
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_alignment>(ref this.alignment, reader);
							break;

						// c_ChildNodeMaker
						case "border":	// ㋒CT_border
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_border>(ref this.border, reader);
							break;

						// c_ChildNodeMaker
						case "fill":	// ㋒CT_fill
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_fill>(ref this.fill, reader);
							break;

						// c_ChildNodeMaker
						case "font":	// ㋒CT_font
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_font>(ref this.font, reader);
							break;

						// c_ChildNodeMaker
						case "numFmt":	// ㋒CT_numFmt
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_numFmt>(ref this.numFmt, reader);
							break;

						// c_ChildNodeMaker
						case "protection":	// ㋒CT_protection
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_protection>(ref this.protection, reader);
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

/*
 * Parses the cellStyles list and finds or adds a named style. SearchCellStyleNo scans the children
 * linearly by name. When no child has that name, it appends a new cellStyle with the key's name
 * and xfId, rewrites the count attribute, and returns the new index.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// セルスタイルの集まり（cellStyles）
	/// </summary>
	internal class CT_cellStyles : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr count;

		public CT_cellStyles()
		{
		}

		public CT_cellStyles(XmlReader reader, XlsxBase parent)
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
						case "cellStyle":	// e_CT_cellStyle
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_cellStyle>(reader);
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

		// スタイル名で探す。なければ追加する。戻り値はセルスタイル番号
		internal int SearchCellStyleNo(CellStyleKey cellStyleKey)
		{
			if (cellStyleKey == null || cellStyleKey.name == null)
			{ return -1;}

			int count = GetMainChildCount();
			for (int loop = 0; loop < count; loop++)
			{
				CT_cellStyle cellStyle = (CT_cellStyle)mainNodeList[loop];
				if (cellStyle.name != null && string.Compare(cellStyle.name.value, cellStyleKey.name) == 0)
				{ return loop;}
			}

			CT_cellStyle ct_cellStyle = new CT_cellStyle();
			ct_cellStyle.SetParent(this, "cellStyle");
			ct_cellStyle.name = new XlsxBaseAttr();
			ct_cellStyle.name.value = cellStyleKey.name;
			ct_cellStyle.LearnAttribute("name", null, ct_cellStyle.name, false, -1);
			ct_cellStyle.xfId = new XlsxBaseAttr();
			// Both the text attribute and internalxfId are set, so the new entry matches what
			// parsing would have produced.
			ct_cellStyle.xfId.value = cellStyleKey.xfId.ToString();
			ct_cellStyle.LearnAttribute("xfId", null, ct_cellStyle.xfId, false, -1);
			ct_cellStyle.internalxfId = cellStyleKey.xfId;

			this.AddChild(ct_cellStyle);

			// 件数は書き出し時に更新されないので、ここで更新
			if (this.count == null)
			{
				this.count = new XlsxBaseAttr();
				this.LearnAttribute("count", null, this.count, false, 0);
			}
			this.count.value = GetMainChildCount().ToString();
			this.SetModify();

			// The returned index equals the old child count. Example: 2 styles exist and "Note" is
			// new, so it is added as number 2 and count becomes "3".
			return count;
		}
	}
}

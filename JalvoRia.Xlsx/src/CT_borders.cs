/*
 * Holds the borders list of the stylesheet and maps a BorderKey to a border index. SearchBorderNo
 * keeps a second list, searchTable, sorted by border key. It binary-searches that list, and if
 * nothing matches it builds and appends a new CT_border and updates the count attribute. Border
 * indexes are positions in the child list, and searchTable only supplies fast lookup.
 */
using System.Xml;
using System.Collections.Generic;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// スタイルシートの罫線の集まり（borders）
	/// </summary>
	internal class CT_borders : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr count;

		/// <summary>
		/// Child borders kept in key order through ChildCompare. Each entry carries its child-list
		/// position in orgTblNo.
		/// </summary>
		internal List<XlsxBase> searchTable = new List<XlsxBase>();

		public CT_borders()
		{
		}

		public CT_borders(XmlReader reader, XlsxBase parent)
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
					searchTable.Clear();
					searchTable = null;
				}
			}
			base.Dispose(disposing);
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
						case "border":	// e_CT_border
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_border>(reader);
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

		// 罫線を探す。なければ追加する。戻り値は罫線番号
		internal int SearchBorderNo(BorderKey borderKey)
		{
			// The table is rebuilt whenever its size differs from the child count, for example on
			// the first call after parsing. Additions made by this method keep both in step.
			int count = GetMainChildCount();
			if (count != searchTable.Count)
			{
				searchTable.Clear();
				for (int loop = 0; loop < count; loop++)
				{
					CT_border findBorder = (CT_border)mainNodeList[loop];
					findBorder.orgTblNo = loop;
					this.SortedAddChild(findBorder, searchTable);
				}
			}

			// A null key still rebuilds the table but returns -1.
			if (borderKey == null)
			{ return -1;}

			// A throwaway probe object carries only the key for the comparison.
			CT_border search = new CT_border();
			search.borderKey = borderKey;
			int comp = this.BinarySearch(search, SearchMode.FindOnly, searchTable);
			if (comp >= 0)
			{
				CT_border find = (CT_border)searchTable[comp];
				return find.orgTblNo;
			}

			CT_border ct_border = new CT_border();
			ct_border.SetParent(this, "border");
			borderKey.CopyTo(ref ct_border.borderKey);
			ct_border.KeyToTag();
			// The new border's index is the child count before adding. Example: with 3 borders,
			// the new one becomes number 3 and count becomes "4".
			ct_border.orgTblNo = count;

			this.AddChild(ct_border);
			this.SortedAddChild(ct_border, searchTable);

			// 件数は書き出し時に更新されないので、ここで更新
			if (this.count == null)
			{
				this.count = new XlsxBaseAttr();
				this.LearnAttribute("count", null, this.count, false, 0);
			}
			this.count.value = GetMainChildCount().ToString();
			this.SetModify();

			return count;
		}

		/// <summary>
		/// Orders children by their borderKey, delegating to CT_border.Compare.
		/// </summary>
		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			CT_border f1 = (CT_border)item1;
			CT_border f2 = (CT_border)item2;

			return CT_border.Compare(f1.borderKey, f2.borderKey);
		}
	}
}

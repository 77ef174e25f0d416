/*
 * Parses a cellXfs or cellStyleXfs list and maps an XFKey to an xf index. SearchXfNo keeps
 * searchTable sorted by XFKey.Compare and binary-searches it. On a miss it builds a CT_xf from the
 * key, appends it, and updates the count attribute. The index returned is always a position in the
 * child list, carried in orgTblNo.
 */
using System.Xml;
using System.Collections.Generic;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// セル書式の集まり（cellXfs、cellStyleXfs）
	/// </summary>
	internal class CT_cellXfs : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr count;

		/// <summary>
		/// Sorted view of the child xf entries, used only for lookup. Its size is compared with the
		/// child count to detect when it must be rebuilt.
		/// </summary>
		internal List<XlsxBase> searchTable = new List<XlsxBase>();

		public CT_cellXfs()
		{
		}

		public CT_cellXfs(XmlReader reader, XlsxBase parent)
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
						case "xf":	// e_CT_xf
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_xf>(reader);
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

		// セル書式を探す。なければ追加する。戻り値は xf 番号
		internal int SearchXfNo(XFKey xfKey)
		{
			int count = GetMainChildCount();
			// Rebuilt when the sizes differ, for example on the first call; each xf gets its child
			// position in orgTblNo during the rebuild.
			if (count != searchTable.Count)
			{
				searchTable.Clear();
				for (int loop = 0; loop < count; loop++)
				{
					CT_xf findXf = (CT_xf)mainNodeList[loop];
					findXf.orgTblNo = loop;
					this.SortedAddChild(findXf, searchTable);
				}
			}

			// A null key returns -1, but only after the table has been brought up to date.
			if (xfKey == null)
			{ return -1;}

			CT_xf search = new CT_xf();
			search.xfKey = xfKey;
			int comp = this.BinarySearch(search, SearchMode.FindOnly, searchTable);
			if (comp >= 0)
			{
				CT_xf find = (CT_xf)searchTable[comp];
				return find.orgTblNo;
			}

			CT_xf ct_xf = new CT_xf();
			ct_xf.SetParent(this, "xf");
			// The key is copied into the new xf before KeyToTag turns it into attributes and
			// children.
			xfKey.CopyTo(ref ct_xf.xfKey);
			ct_xf.KeyToTag();
			// The new xf takes the next index. Example: with 5 existing xfs it becomes 5, and
			// count becomes "6".
			ct_xf.orgTblNo = count;

			this.AddChild(ct_xf);
			this.SortedAddChild(ct_xf, searchTable);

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
		/// Orders children by their xfKey so that searchTable stays sorted.
		/// </summary>
		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			CT_xf f1 = (CT_xf)item1;
			CT_xf f2 = (CT_xf)item2;

			return XFKey.Compare(f1.xfKey, f2.xfKey);
		}
	}
}

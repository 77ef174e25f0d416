/*
 * Holds the stylesheet's font list and finds or adds fonts by FontKey. GetElementData reads the
 * count attribute and each font child. SearchFontNo keeps a second list, searchTable, ordered for
 * BinarySearch through ChildCompare. It rebuilds that list whenever its size differs from the font
 * count and returns the font's index in mainNodeList.
 */
using System.Xml;
using System.Collections.Generic;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// スタイルシートのフォントの集まり（fonts）
	/// </summary>
	internal class CT_fonts : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr count;

		internal List<XlsxBase> searchTable = new List<XlsxBase>();

		public CT_fonts()
		{
		}

		public CT_fonts(XmlReader reader, XlsxBase parent)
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
						case "font":	// e_CT_font
							this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_font>(reader);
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

		// フォントを探す。なければ追加する。戻り値はフォント番号
		internal int SearchFontNo(FontKey fontKey)
		{
			int count = GetMainChildCount();
			// Rebuilding also writes each font's index into orgTblNo. A null fontKey stops after
			// this step and returns -1.
			if (count != searchTable.Count)
			{
				searchTable.Clear();
				for (int loop = 0; loop < count; loop++)
				{
					CT_font findFont = (CT_font)mainNodeList[loop];
					findFont.orgTblNo = loop;
					this.SortedAddChild(findFont, searchTable);
				}
			}

			if (fontKey == null)
			{ return -1;}

			CT_font search = new CT_font();
			// The probe font is never added; it only carries the caller's key for ChildCompare.
			search.fontKey = fontKey;
			int comp = this.BinarySearch(search, SearchMode.FindOnly, searchTable);
			if (comp >= 0)
			{
				CT_font find = (CT_font)searchTable[comp];
				return find.orgTblNo;
			}

			CT_font ct_font = new CT_font();
			ct_font.SetParent(this, "font");
			fontKey.CopyTo(ref ct_font.fontKey);
			ct_font.KeyToTag();
			// New fonts are appended, so the returned number is the old count; for example, with 5
			// fonts and no match, the new font is number 5 and count becomes "6".
			ct_font.orgTblNo = count;

			this.AddChild(ct_font);
			this.SortedAddChild(ct_font, searchTable);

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

		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			CT_font f1 = (CT_font)item1;
			CT_font f2 = (CT_font)item2;

			// Only fontKey takes part, so two fonts match when their keys do, whatever their
			// learned attributes or unknown children.
			return CT_font.Compare(f1.fontKey, f2.fontKey);
		}
	}
}

/*
 * Reads a worksheet's hyperlink list and moves each link's cell range when rows or columns are
 * inserted or deleted, removing links whose cells are gone.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// hyperlinks（ハイパーリンクの一覧）
	/// </summary>
	internal class CT_hyperlinks : XlsxBase
	{
		public CT_hyperlinks()
		{
			// リンクがなければ書き出さない
			baseExtendFlags |= BASEFLAG_NoExportByCountZero;
		}

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int count = reader.AttributeCount;
				for (int i = 0; i < count; i++)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement)
			{
				return true;
			}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{
					break;
				}
				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "hyperlink":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_hyperlink>(reader);
							break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		// 行・列の挿入／削除に合わせてリンクの範囲をずらす
		internal bool ChangeAddress(int baseX, int baseY, int deleteXCount, int deleteYCount, int moveXCount, int moveYCount)
		{
			// The loop walks backward so that RemoveChild(i) does not shift links still waiting to
			// be checked.
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_hyperlink link = (CT_hyperlink)mainNodeList[i];
				int sx = -1;
				int sy = -1;
				int ex = -1;
				int ey = -1;
				int sflg = 0;
				int eflg = 0;
				// Links with no ref, or with a ref that A1toXYW cannot parse, are left untouched.
				if (!XlsxBaseAttr.IsValid(link.reference) ||
					!XlsxShared.A1toXYW(link.reference.value, ref sx, ref sy, ref ex, ref ey, ref sflg, ref eflg))
				{
					continue;
				}
				int result = FormulaCtrl.ChangeAddressXYW(baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount,
					ref sx, ref sy, 3, ref ex, ref ey, 3, false);
				// As used here, result 0 means the range is unchanged and 2 means it was deleted.
				// Any other value means sx, sy, ex and ey now hold the moved range, which
				// SetRefAddress turns back into text.
				if (result == 0)
				{
					continue;
				}
				if (result == 2)
				{
					// リンクしていたセルが消えた
					RemoveChild(i);
				}
				else
				{
					link.reference.value = XlsxShared.SetRefAddress(sx, sy, ex, ey);
				}
				SetModify();
			}
			return true;
		}
	}
}

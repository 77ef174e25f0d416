/*
 * Holds the column definitions of a sheet as non-overlapping ranges. Every editing method first
 * calls SplitColumn so that a definition boundary falls exactly at the edges of the affected
 * range. After that, whole definitions can be changed, shifted or removed. SetRange keeps each
 * definition's XML attributes in step with its 0-based range.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// cols（列の幅・書式の一覧。internalMin の順に並ぶ、範囲は重ならない）
	/// </summary>
	internal class CT_cols : XlsxBase
	{
		public CT_cols()
		{
			// 列の定義がなければ書き出さない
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
						case "col":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_col>(reader);
							break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Orders definitions by start column, which SortedAddChild uses when inserting.
		/// </summary>
		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			return ((CT_col)item1).internalMin - ((CT_col)item2).internalMin;
		}

		// 列 rx を含む定義
		internal CT_col SelectColumn(int rx)
		{
			int n = GetMainChildCount();
			for (int i = 0; i < n; i++)
			{
				CT_col col = (CT_col)mainNodeList[i];
				if (col.internalMin <= rx && rx <= col.internalMax)
				{
					return col;
				}
			}
			return null;
		}

		// 列 rx を含む定義を rx の前後で二つに分ける
		private void SplitColumn(int rx)
		{
			CT_col col = SelectColumn(rx);
			if (col == null || col.internalMin == rx)
			{
				return;
			}
			CT_col next = new CT_col();
			next.Copy(col);
			next.SetParent(this, "col");
			next.SetRange(rx, col.internalMax);
			col.SetRange(col.internalMin, rx - 1);
			SortedAddChild(next, null);
		}

		// 列 min..max を設定する（deleteThisData なら定義を消す）。先頭の列の定義を返す
		internal CT_col CreateColumn(ColumnKey columnKey)
		{
			int sx = columnKey.min;
			int ex = columnKey.max;
			SplitColumn(sx);
			SplitColumn(ex + 1);
			SetModify();

			if (columnKey.deleteThisData)
			{
				// Walks backwards so that removals do not shift the indexes still to be visited.
				for (int i = GetMainChildCount() - 1; i >= 0; i--)
				{
					CT_col col = (CT_col)mainNodeList[i];
					if (col.internalMin >= sx && col.internalMax <= ex)
					{
						RemoveChild(i);
					}
				}
				return null;
			}

			CT_col ret = null;
			int rx = sx;
			while (rx <= ex)
			{
				CT_col col = SelectColumn(rx);
				if (col == null)
				{
					// 次の定義の手前までを新しく作る
					int end = ex;
					foreach (CT_col c in mainNodeList)
					{
						if (c.internalMin > rx && c.internalMin <= end)
						{
							end = c.internalMin - 1;
						}
					}
					col = new CT_col();
					col.SetParent(this, "col");
					col.SetRange(rx, end);
					SortedAddChild(col, null);
				}
				col.SetKey(columnKey);
				if (ret == null)
				{
					ret = col;
				}
				rx = col.internalMax + 1;
			}
			return ret;
		}

		// 列 rx の前に count 列入れる
		internal bool ColumnInsert(int rx, int count)
		{
			SplitColumn(rx);
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_col col = (CT_col)mainNodeList[i];
				if (col.internalMin < rx)
				{
					break;
				}
				if (col.internalMin + count > XlsxShared.XLSX_MAX_COLUMN)
				{
					RemoveChild(i);
				}
				else
				{
					col.SetRange(col.internalMin + count, System.Math.Min(col.internalMax + count, XlsxShared.XLSX_MAX_COLUMN));
				}
			}
			SetModify();
			return true;
		}

		// 列 rx から count 列の定義を消す（condense なら後ろの列を詰める）
		internal bool ColumnDelete(int rx, int count, bool condense)
		{
			SplitColumn(rx);
			SplitColumn(rx + count);
			for (int i = GetMainChildCount() - 1; i >= 0; i--)
			{
				CT_col col = (CT_col)mainNodeList[i];
				if (col.internalMax < rx)
				{
					break;
				}
				if (col.internalMin < rx + count)
				{
					RemoveChild(i);
				}
				else if (condense)
				{
					col.SetRange(col.internalMin - count, col.internalMax - count);
				}
			}
			SetModify();
			return true;
		}
	}
}

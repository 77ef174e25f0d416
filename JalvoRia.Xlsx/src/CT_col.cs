/*
 * Parses one col element and keeps both the XML attributes and 0-based internalMin/internalMax for
 * range work. Copy, SetRange and SetKey let CT_cols split a definition, move its range, and apply
 * width and style. Each of them writes through SetAttribute, so the typed fields and the attribute
 * list stay linked.
 */
using System.Globalization;
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// col（列 min..max の幅と書式）
	/// </summary>
	internal class CT_col : XlsxBase
	{
		internal XlsxBaseAttr min;
		internal XlsxBaseAttr max;
		internal XlsxBaseAttr width;
		internal XlsxBaseAttr style;
		internal XlsxBaseAttr hidden;
		internal XlsxBaseAttr customWidth;

		// 0 始まりの列番号
		internal int internalMin = -1;
		/// <summary>
		/// Stays -1 only while the definition has no parsed range.
		/// </summary>
		internal int internalMax = -1;

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int count = reader.AttributeCount;
				for (int i = 0; i < count; i++)
				{
					reader.MoveToAttribute(i);
					switch (reader.Name)
					{
						case "min":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref min, reader);
							break;
						case "max":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref max, reader);
							break;
						case "width":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref width, reader);
							break;
						case "style":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref style, reader);
							break;
						case "hidden":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref hidden, reader);
							break;
						case "customWidth":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref customWidth, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}

			// Example: min="3" max="5" gives internalMin 2 and internalMax 4. If max is missing or
			// not an integer, the range is the single column internalMin. If min is missing,
			// internalMin stays at its initial -1.
			if (XlsxBaseAttr.IsValid(min) && int.TryParse(min.value, out internalMin))
			{
				internalMin--;
			}
			if (XlsxBaseAttr.IsValid(max) && int.TryParse(max.value, out internalMax))
			{
				internalMax--;
			}
			else
			{
				internalMax = internalMin;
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
					AppendDefaultNodeList(reader);
				}
			}
			return true;
		}

		// 属性をそっくり写す（範囲を分けるとき）
		internal void Copy(CT_col s)
		{
			base.Copy(s);
			foreach (XlsxBaseAttr a in attributeList)
			{
				switch (a.name)
				{
					case "min": min = a; break;
					case "max": max = a; break;
					case "width": width = a; break;
					case "style": style = a; break;
					case "hidden": hidden = a; break;
					case "customWidth": customWidth = a; break;
				}
			}
			internalMin = s.internalMin;
			internalMax = s.internalMax;
		}

		// 範囲を変える（0 始まり）
		internal void SetRange(int sx, int ex)
		{
			internalMin = sx;
			internalMax = ex;
			min = SetAttribute(min, "min", (sx + 1).ToString());
			max = SetAttribute(max, "max", (ex + 1).ToString());
			SetModify();
		}

		// ColumnKey の幅・書式を設定する
		internal void SetKey(ColumnKey columnKey)
		{
			if (columnKey.width >= 0)
			{
				if (columnKey.width != 0 && hidden != null)
				{
					RemoveAttribute("hidden");
					hidden = null;
				}
				width = SetAttribute(width, "width", columnKey.width.ToString(CultureInfo.InvariantCulture));
				customWidth = SetAttribute(customWidth, "customWidth", "1");
			}
			if (columnKey.style >= 0)
			{
				style = SetAttribute(style, "style", columnKey.style.ToString());
			}
			SetModify();
		}

		/// <summary>
		/// Creates and registers the attribute on first use, then sets the value; the caller must
		/// store the returned object back in its field.
		/// </summary>
		private XlsxBaseAttr SetAttribute(XlsxBaseAttr attr, string name, string value)
		{
			if (attr == null)
			{
				attr = new XlsxBaseAttr();
				LearnAttribute(name, null, attr);
			}
			attr.value = value;
			return attr;
		}
	}
}

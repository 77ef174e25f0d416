/*
 * Represents one font element from the stylesheet and keeps a FontKey summary of it for matching.
 * Reading stores each known child in its field, then TagToKey turns those children into numeric
 * flags, size, color and name in fontKey. KeyToTag works the other way, building child elements
 * from a key for a new font. Compare orders two keys field by field and is what CT_fonts uses to
 * find an equal font. DeleteScheme keeps the element and the key in step when the scheme child is
 * removed.
 */
using System.Globalization;
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// フォント（styles.xml の fonts/font、dxf/font）
	/// </summary>
	internal class CT_font : XlsxBase
	{
		// c_ChildNodeMember
		internal CT_COMMON_has_val_only b;
		internal CT_COMMON_has_val_only i;
		internal CT_COMMON_has_val_only strike;
		internal CT_COMMON_has_val_only condense;
		internal CT_COMMON_has_val_only extend;
		internal CT_COMMON_has_val_only outline;
		internal CT_COMMON_has_val_only shadow;
		internal CT_COMMON_has_val_only u;
		internal CT_COMMON_has_val_only vertAlign;
		internal CT_COMMON_has_val_only sz;
		internal CT_color color;
		internal CT_COMMON_has_val_only name;
		internal CT_COMMON_has_val_only family;
		internal CT_COMMON_has_val_only charset;
		internal CT_COMMON_has_val_only scheme;

		/// <summary>
		/// This is the font's index in the parent's mainNodeList; it stays -1 until
		/// CT_fonts.SearchFontNo sets it while building its search table.
		/// </summary>
		internal int orgTblNo = -1;
		/// <summary>
		/// Used for comparing fonts; it is filled by TagToKey after reading, or supplied by the
		/// caller before KeyToTag.
		/// </summary>
		internal FontKey fontKey = new FontKey();

		public CT_font()
		{
		}

		public CT_font(XmlReader reader, XlsxBase parent)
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
					this.b = null;
					this.i = null;
					this.strike = null;
					this.condense = null;
					this.extend = null;
					this.outline = null;
					this.shadow = null;
					this.u = null;
					this.vertAlign = null;
					this.sz = null;
					this.color = null;
					this.name = null;
					this.family = null;
					this.charset = null;
					this.scheme = null;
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
					// Every attribute of font is kept as a learned one; none has its own field.
					this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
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
						// c_ChildNodeMaker
						case "b":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.b, reader);
							break;
						case "i":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.i, reader);
							break;
						case "strike":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.strike, reader);
							break;
						case "condense":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.condense, reader);
							break;
						case "extend":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.extend, reader);
							break;
						case "outline":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.outline, reader);
							break;
						case "shadow":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.shadow, reader);
							break;
						case "u":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.u, reader);
							break;
						case "vertAlign":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.vertAlign, reader);
							break;
						case "sz":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.sz, reader);
							break;
						case "color":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_color>(ref this.color, reader);
							break;
						case "name":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.name, reader);
							break;
						case "family":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.family, reader);
							break;
						case "charset":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.charset, reader);
							break;
						case "scheme":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_val_only>(ref this.scheme, reader);
							break;

						// c_ChildNode_AnyMaker
						default:
							this.AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}

			// This runs only after all children are read, so every field the key depends on is
			// set. An empty <font/> returns earlier and never reaches this call, leaving fontKey
			// as constructed.
			TagToKey();

			return true;
		}

		// 真偽値の要素（<b/> は val 省略で真）
		private static int GetFlag(CT_COMMON_has_val_only node)
		{
			// For example, no node gives 0, <b/> gives 1, val="1" or val="true" gives 1, and
			// val="0", "false" or any other text gives 0.
			if (node == null)
			{ return 0;}
			if (XlsxBaseAttr.IsValid(node.val) == false)
			{ return 1;}
			return (node.val.value == "1" || node.val.value == "true") ? 1 : 0;
		}

		internal void TagToKey()
		{
			FontDefine attr = fontKey.attr;

			attr.b = GetFlag(b);
			attr.i = GetFlag(i);
			attr.strike = GetFlag(strike);
			attr.condense = GetFlag(condense);
			attr.extend = GetFlag(extend);
			attr.outline = GetFlag(outline);
			attr.shadow = GetFlag(shadow);

			// When u is absent, attr.u is left as it was. A val name that GetIndex does not know
			// comes back negative and is stored as 0.
			if (u != null)
			{
				// <u/> は single
				attr.u = XlsxBaseAttr.IsValid(u.val) ? ST_UnderlineValues.GetIndex(u.val.value) : 1;
				if (attr.u < 0)
				{ attr.u = 0;}		// none
			}

			if (vertAlign != null && XlsxBaseAttr.IsValid(vertAlign.val))
			{ attr.vertAlign = ST_VerticalAlignRun.GetIndex(vertAlign.val.value);}

			// The value is parsed with the invariant culture, so "10.5" reads as 10.5 on any
			// locale; text that fails to parse leaves sz at 0.
			if (sz != null && XlsxBaseAttr.IsValid(sz.val))
			{ double.TryParse(sz.val.value, NumberStyles.Float, CultureInfo.InvariantCulture, out attr.sz);}

			if (color != null)
			{ attr.col = color.colorDefine;}

			if (name != null && XlsxBaseAttr.IsValid(name.val))
			{ fontKey.name = name.val.value;}

			// A failed parse of family here, or of charset below, stores 0 in the key.
			if (family != null && XlsxBaseAttr.IsValid(family.val))
			{ int.TryParse(family.val.value, out attr.family);}

			if (charset != null && XlsxBaseAttr.IsValid(charset.val))
			{ int.TryParse(charset.val.value, out attr.charset);}

			if (scheme != null && XlsxBaseAttr.IsValid(scheme.val))
			{ attr.scheme = ST_FontScheme.GetIndex(scheme.val.value);}
		}

		// val 属性だけの子要素を作って追加
		private CT_COMMON_has_val_only CreateValNode(string tagName, string value)
		{
			CT_COMMON_has_val_only node = new CT_COMMON_has_val_only();
			node.SetParent(this, tagName);
			// A null value leaves out the val attribute, giving an element such as <b/>, which
			// GetFlag reads as true.
			if (value != null)
			{
				node.val = new XlsxBaseAttr();
				node.val.value = value;
				node.LearnAttribute("val", null, node.val, false, -1);
			}
			// The node is added to the default node list as well as being returned; the caller
			// stores it in the typed field.
			this.AppendDefaultNodeList(null, node, -1, false);
			return node;
		}

		// fontKey から子要素を作る（新しいフォント用）
		internal void KeyToTag()
		{
			FontDefine attr = fontKey.attr;

			// Only non-zero flags produce elements. A zero flag has no element, which GetFlag
			// reads back as 0.
			if (attr.b != 0) { b = CreateValNode("b", null);}
			if (attr.i != 0) { i = CreateValNode("i", null);}
			if (attr.strike != 0) { strike = CreateValNode("strike", null);}
			if (attr.condense != 0) { condense = CreateValNode("condense", null);}
			if (attr.extend != 0) { extend = CreateValNode("extend", null);}
			if (attr.outline != 0) { outline = CreateValNode("outline", null);}
			if (attr.shadow != 0) { shadow = CreateValNode("shadow", null);}
			// A u value of 1 is written as a bare <u/>, matching TagToKey's rule that a u without
			// val means 1; other positive indexes are written by name.
			if (attr.u > 0)
			{ u = CreateValNode("u", (attr.u == 1) ? null : ST_UnderlineValues.GetName(attr.u));}
			if (attr.vertAlign > 0)
			{ vertAlign = CreateValNode("vertAlign", ST_VerticalAlignRun.GetName(attr.vertAlign));}
			// The invariant culture keeps a decimal point, so 11.5 becomes "11.5" on every locale.
			if (attr.sz > 0)
			{ sz = CreateValNode("sz", attr.sz.ToString(CultureInfo.InvariantCulture));}
			// A color element is added only when at least one of the validFlgs bits is set.
			if (attr.col != null && attr.col.validFlgs != 0)
			{ color = CreateColor(attr.col, "color");}
			if (fontKey.name != null)
			{ name = CreateValNode("name", fontKey.name);}
			if (attr.family > 0)
			{ family = CreateValNode("family", attr.family.ToString());}
			if (attr.charset > 0)
			{ charset = CreateValNode("charset", attr.charset.ToString());}
			if (attr.scheme > 0)
			{ scheme = CreateValNode("scheme", ST_FontScheme.GetName(attr.scheme));}

			SetModify();
		}

		// scheme 要素を削除（基本フォントの変更時）
		internal void DeleteScheme()
		{
			if (scheme != null)
			{
				// The scheme node is taken out of the node list under its tag, and the field is
				// cleared as well.
				DELETE_DEFAULT_NODE_TAG(scheme, "scheme");
				scheme = null;
			}
			// Zeroing the key keeps later comparisons in line with the element, which now has no
			// scheme.
			fontKey.attr.scheme = 0;
			SetModify();
		}

		private static int Flag(int value)
		{
			return (value != 0) ? 1 : 0;
		}

		internal static int Compare(FontKey item1, FontKey item2)
		{
			// Keys are compared in this order: name (ordinal, case-sensitive), size, the seven
			// flags, underline, vertical alignment, scheme, family, charset, then color. The first
			// difference decides the result.
			FontDefine a1 = item1.attr;
			FontDefine a2 = item2.attr;
			int result;

			// b, i などは 0 以外を真として比べる

			if ((result = string.CompareOrdinal(item1.name, item2.name)) != 0)
			{ return result;}
			if ((result = a1.sz.CompareTo(a2.sz)) != 0)
			{ return result;}
			// Flag folds any non-zero value to 1, so b=2 and b=1 compare as equal.
			if ((result = Flag(a1.b) - Flag(a2.b)) != 0)
			{ return result;}
			if ((result = Flag(a1.i) - Flag(a2.i)) != 0)
			{ return result;}
			if ((result = Flag(a1.strike) - Flag(a2.strike)) != 0)
			{ return result;}
			if ((result = Flag(a1.condense) - Flag(a2.condense)) != 0)
			{ return result;}
			if ((result = Flag(a1.extend) - Flag(a2.extend)) != 0)
			{ return result;}
			if ((result = Flag(a1.outline) - Flag(a2.outline)) != 0)
			{ return result;}
			if ((result = Flag(a1.shadow) - Flag(a2.shadow)) != 0)
			{ return result;}
			if ((result = a1.u - a2.u) != 0)
			{ return result;}
			if ((result = a1.vertAlign - a2.vertAlign) != 0)
			{ return result;}
			// scheme の -1（削除指定）は無しと同じ
			if ((result = System.Math.Max(a1.scheme, 0) - System.Math.Max(a2.scheme, 0)) != 0)
			{ return result;}
			if ((result = a1.family - a2.family) != 0)
			{ return result;}
			if ((result = a1.charset - a2.charset) != 0)
			{ return result;}
			// This is reached only when every other field ties, so two keys are equal only if
			// ColorDefine.Compare also returns 0.
			return ColorDefine.Compare(a1.col, a2.col);
		}
	}
}

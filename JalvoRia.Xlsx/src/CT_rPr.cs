/*
 * Reads character properties. sz, b, i and u are kept as named attributes, a:solidFill, a:latin
 * and a:ea as typed children, and everything else is preserved. SetTextFont works the other way:
 * it turns an XlsxDrawTxBody_r font description into attributes and children, creating only those
 * that carry a value. CreateFont builds a:latin or a:ea from typeface, pitchFamily and charset.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// a:rPr / a:endParaRPr (CT_TextCharacterProperties)
	/// @sz @b @i @u, a:solidFill, a:latin, a:ea
	/// 共有文字列のリッチテキスト &lt;r&gt;&lt;rPr&gt; (CT_RPrElt) の子要素はそのまま保持して書き戻す
	/// </summary>
	internal class CT_rPr : XlsxBase
	{
		internal XlsxBaseAttr sz; // ST_TextFontSize (1/100 pt)
		internal XlsxBaseAttr b; // xsd:boolean
		internal XlsxBaseAttr i; // xsd:boolean
		internal XlsxBaseAttr u; // ST_TextUnderlineType
		internal CT_solidFill solidFill;
		internal CT_latin latin;
		internal CT_latin ea;

		public CT_rPr() { }
		public CT_rPr(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed && disposing)
			{
				solidFill = null;
				latin = null;
				ea = null;
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int attrCount = reader.AttributeCount;
				for (int n = 0; n < attrCount; ++n)
				{
					reader.MoveToAttribute(n);
					switch (reader.Name)
					{
						case "sz": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sz, reader); break;
						case "b": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref b, reader); break;
						case "i": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref i, reader); break;
						case "u": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref u, reader); break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement) break;
					if (reader.NodeType != XmlNodeType.Element) continue;
					switch (reader.Name)
					{
						case "a:solidFill": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_solidFill>(ref solidFill, reader); break;
						case "a:latin": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_latin>(ref latin, reader); break;
						// a:ea has the same shape as a:latin, so it reuses CT_latin and is stored
						// in its own field.
						case "a:ea": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_latin>(ref ea, reader); break;
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		// 文字の書式 (drawValue.txBody.writeStringData) を属性と子要素にする
		internal void SetTextFont(XlsxDrawTxBody_r font)
		{
			// Only a positive size is written. For example, a size of 1100 gives sz="1100", and 0
			// leaves the attribute off.
			if (font.sz > 0)
			{
				sz = new XlsxBaseAttr();
				sz.value = font.sz.ToString();
				LearnAttribute("sz", null, sz);
			}
			// Any nonzero b or i is written as "1". Zero writes nothing rather than "0".
			if (font.b != 0)
			{
				b = new XlsxBaseAttr();
				b.value = "1";
				LearnAttribute("b", null, b);
			}
			if (font.i != 0)
			{
				i = new XlsxBaseAttr();
				i.value = "1";
				LearnAttribute("i", null, i);
			}
			// An empty or null underline type leaves u off.
			if (!string.IsNullOrEmpty(font.u))
			{
				u = new XlsxBaseAttr();
				u.value = font.u;
				LearnAttribute("u", null, u);
			}

			// 子要素の順序: a:solidFill, a:latin, a:ea
			if (!string.IsNullOrEmpty(font.rPr_solidFill.srgbClr_val) || font.rPr_solidFill.schemeClr_val > 0)
			{
				// A fill is made when either an RGB value or a positive scheme index is given. The
				// RGB value wins when both are present.
				solidFill = new CT_solidFill();
				solidFill.SetParent(this, "a:solidFill");
				AppendDefaultNodeList(null, solidFill);
				if (!string.IsNullOrEmpty(font.rPr_solidFill.srgbClr_val))
				{
					solidFill.srgbClr = solidFill.CreateSrgbClr("a:srgbClr", font.rPr_solidFill.srgbClr_val);
				}
				else
				{
					solidFill.schemeClr = solidFill.CreateSchemeClr("a:schemeClr", null);
					// The scheme index is turned into its name through ST_SchemeColorVal.GetName
					// and placed in the val attribute of the new schemeClr.
					solidFill.schemeClr.val.value = ST_SchemeColorVal.GetName(font.rPr_solidFill.schemeClr_val);
				}
			}
			// A font element is made only for a non-empty typeface, so a:latin and a:ea are each
			// optional.
			if (!string.IsNullOrEmpty(font.latin.typeface))
			{
				latin = CreateFont("a:latin", font.latin);
			}
			if (!string.IsNullOrEmpty(font.ea.typeface))
			{
				ea = CreateFont("a:ea", font.ea);
			}

			SetModify();
		}

		private CT_latin CreateFont(string tagName, XlsxDrawTxBody_font font)
		{
			var objFont = new CT_latin();
			objFont.typeface = new XlsxBaseAttr();
			objFont.SetParent(this, tagName);
			AppendDefaultNodeList(null, objFont);

			objFont.typeface.value = font.typeface;
			objFont.LearnAttribute("typeface", null, objFont.typeface);
			// A value of -1 in pitchFamily or charset means "not set", so that attribute is left
			// off. Any other value, 0 included, is written.
			if (font.pitchFamily != -1)
			{
				objFont.pitchFamily = new XlsxBaseAttr();
				objFont.pitchFamily.value = font.pitchFamily.ToString();
				objFont.LearnAttribute("pitchFamily", null, objFont.pitchFamily);
			}
			if (font.charset != -1)
			{
				objFont.charset = new XlsxBaseAttr();
				objFont.charset.value = font.charset.ToString();
				objFont.LearnAttribute("charset", null, objFont.charset);
			}
			return objFont;
		}
	}
}

/*
 * Reads and builds a shape style element. Its four reference children (line, fill, effect and
 * font) are all held as CT_lnRef, because each carries an idx attribute and a colour child.
 * GetElementData fills the four fields from the reader and passes any other child to the default
 * node list, so that child is kept for writing back. CreateLnRef and CreateFontRef pick the idx
 * and the colour source from an XlsxDrawValue, and both end in CreateRef. CreateRef builds the
 * child, registers it under this node and marks the node modified.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// xdr:style (CT_ShapeStyle)
	/// a:lnRef, a:fillRef, a:effectRef, a:fontRef (どれも idx 属性と色の子要素を持つので CT_lnRef で扱う)
	/// </summary>
	internal class CT_style : XlsxBase
	{
		internal CT_lnRef lnRef;
		internal CT_lnRef fillRef;
		internal CT_lnRef effectRef;
		internal CT_lnRef fontRef;

		public CT_style() { }
		public CT_style(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed && disposing)
			{
				lnRef = null;
				fillRef = null;
				effectRef = null;
				fontRef = null;
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int attrCount = reader.AttributeCount;
				for (int i = 0; i < attrCount; ++i)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}
				reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while (reader.Read())
				{
					// The loop stops at the first end tag met at this level. Only Element nodes
					// reach the switch, so text and whitespace between children are skipped.
					if (reader.NodeType == XmlNodeType.EndElement) break;
					if (reader.NodeType != XmlNodeType.Element) continue;
					switch (reader.Name)
					{
						case "a:lnRef":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lnRef>(ref lnRef, reader);
							break;
						case "a:fillRef":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lnRef>(ref fillRef, reader);
							break;
						case "a:effectRef":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lnRef>(ref effectRef, reader);
							break;
						case "a:fontRef":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lnRef>(ref fontRef, reader);
							break;
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		// a:lnRef / a:fillRef / a:effectRef を drawValue.style の値で作る
		internal CT_lnRef CreateLnRef(string tagName, XlsxDrawValue drawValue)
		{
			XlsxDrawStyle_Ref styleRef;
			switch (tagName)
			{
				case "a:fillRef": styleRef = drawValue.style.fillRef; break;
				case "a:effectRef": styleRef = drawValue.style.effectRef; break;
				// Any tag other than a:fillRef or a:effectRef falls back to the line reference,
				// including a:lnRef and any unexpected name.
				default: styleRef = drawValue.style.lnRef; break;
			}
			// The numeric idx is written as its decimal text, for example idx 2 gives idx="2".
			return CreateRef(tagName, styleRef.idx.ToString(), styleRef, drawValue);
		}

		// a:fontRef の idx は ST_FontCollectionIndex (本文フォント "minor")
		internal CT_lnRef CreateFontRef(string tagName, XlsxDrawValue drawValue)
		{
			return CreateRef(tagName, "minor", drawValue.style.fontRef, drawValue);
		}

		private CT_lnRef CreateRef(string tagName, string idx, XlsxDrawStyle_Ref styleRef, XlsxDrawValue drawValue)
		{
			var objRef = new CT_lnRef();
			objRef.idx = new XlsxBaseAttr();
			objRef.SetParent(this, tagName);
			// The new child goes into this element's node list but is not stored in lnRef, fillRef
			// or any other field, so the caller must assign the returned object.
			AppendDefaultNodeList(null, objRef);

			objRef.idx.value = idx;
			objRef.LearnAttribute("idx", null, objRef.idx);

			// 色: テーマ色があれば a:schemeClr、無ければ a:scrgbClr
			if (styleRef.schemeClr_val > 0)
			{
				objRef.schemeClr = objRef.CreateSchemeClr("a:schemeClr", drawValue);
				objRef.schemeClr.val.value = ST_SchemeColorVal.GetName(styleRef.schemeClr_val);
			}
			else
			{
				objRef.scrgbClr = objRef.CreateScrgbClr("a:scrgbClr");
				objRef.scrgbClr.r.value = styleRef.r.ToString();
				objRef.scrgbClr.g.value = styleRef.g.ToString();
				objRef.scrgbClr.b.value = styleRef.b.ToString();
			}

			// Marks this style as changed so that the new child is included when the style is
			// written.
			SetModify();
			return objRef;
		}
	}
}

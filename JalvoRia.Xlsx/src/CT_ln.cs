/*
 * Reads a line properties element. The w and cmpd attributes become fields, and the noFill,
 * solidFill, gradFill, prstDash, headEnd and tailEnd children become typed nodes; everything else
 * is kept as learned or default nodes. The Create methods build new children from an
 * XlsxDrawValue, add each through AppendDefaultNodeList, mark the line modified and return the
 * node. None of them stores the node in the typed field; the caller does that.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// a:ln (CT_LineProperties)
	/// @w @cap @cmpd @algn
	/// a:noFill | a:solidFill | a:gradFill | a:pattFill, a:prstDash | a:custDash,
	/// a:round | a:bevel | a:miter, a:headEnd, a:tailEnd, a:extLst
	/// </summary>
	internal class CT_ln : XlsxBase
	{
		internal XlsxBaseAttr w; // ST_LineWidth (EMU)
		internal XlsxBaseAttr cmpd; // ST_CompoundLine
		/// <summary>
		/// noFill is read as a plain XlsxBase node with no typed data of its own.
		/// </summary>
		internal XlsxBase noFill;
		internal CT_solidFill solidFill;
		internal CT_gradFill gradFill;
		internal CT_prstDash prstDash;
		internal CT_lineEnd headEnd;
		internal CT_lineEnd tailEnd;

		public CT_ln() { }
		public CT_ln(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed && disposing)
			{
				noFill = null;
				solidFill = null;
				gradFill = null;
				prstDash = null;
				headEnd = null;
				tailEnd = null;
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
					switch (reader.Name)
					{
						case "w":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref w, reader);
							break;
						case "cmpd":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref cmpd, reader);
							break;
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
					// Text and whitespace between children are skipped, so only elements are
					// dispatched.
					if (reader.NodeType != XmlNodeType.Element) continue;
					switch (reader.Name)
					{
						case "a:noFill": GET_ELEMNTDATA_MACRO_CHILD_NODE<XlsxBase>(ref noFill, reader); break;
						case "a:solidFill": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_solidFill>(ref solidFill, reader); break;
						case "a:gradFill": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_gradFill>(ref gradFill, reader); break;
						case "a:prstDash": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_prstDash>(ref prstDash, reader); break;
						case "a:headEnd": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lineEnd>(ref headEnd, reader); break;
						case "a:tailEnd": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lineEnd>(ref tailEnd, reader); break;
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		internal XlsxBase CreateNoFill(string tagName, XlsxDrawValue drawValue)
		{
			var objNoFill = new XlsxBase();
			objNoFill.SetParent(this, tagName);
			AppendDefaultNodeList(null, objNoFill);

			// SetModify marks this line as changed, not only the new child.
			SetModify();
			return objNoFill;
		}

		// 線の色 (drawValue.ln.solidFill)
		internal CT_solidFill CreateSolidFill(string tagName, XlsxDrawValue drawValue)
		{
			var objSolidFill = new CT_solidFill();
			objSolidFill.SetParent(this, tagName);
			AppendDefaultNodeList(null, objSolidFill);

			// A non-empty RGB value takes precedence. Otherwise a scheme color is made from a null
			// value, and its val is set only when schemeClr_val is above 0, so index 0 keeps
			// whatever CreateSchemeClr gave it.
			if (!string.IsNullOrEmpty(drawValue.ln.solidFill.srgbClr_val))
			{
				objSolidFill.srgbClr = objSolidFill.CreateSrgbClr("a:srgbClr", drawValue.ln.solidFill.srgbClr_val);
			}
			else
			{
				objSolidFill.schemeClr = objSolidFill.CreateSchemeClr("a:schemeClr", null);
				if (drawValue.ln.solidFill.schemeClr_val > 0)
				{
					objSolidFill.schemeClr.val.value = ST_SchemeColorVal.GetName(drawValue.ln.solidFill.schemeClr_val);
				}
			}

			SetModify();
			return objSolidFill;
		}

		internal CT_prstDash CreatePrstDash(string tagName, XlsxDrawValue drawValue)
		{
			var objPrstDash = new CT_prstDash();
			// val is created before SetParent and is registered only after its value is set, so
			// the learned attribute carries drawValue.ln.prstDash.
			objPrstDash.val = new XlsxBaseAttr();
			objPrstDash.SetParent(this, tagName);
			AppendDefaultNodeList(null, objPrstDash);

			objPrstDash.val.value = drawValue.ln.prstDash;
			objPrstDash.LearnAttribute("val", null, objPrstDash.val);

			SetModify();
			return objPrstDash;
		}

		/// <summary>
		/// Head and tail ends differ only in which drawValue.ln fields they pass to CreateLineEnd.
		/// </summary>
		internal CT_lineEnd CreateHeadEnd(string tagName, XlsxDrawValue drawValue)
		{
			return CreateLineEnd(tagName, drawValue.ln.headEnd_type, drawValue.ln.headEnd_w, drawValue.ln.headEnd_len);
		}

		internal CT_lineEnd CreateTailEnd(string tagName, XlsxDrawValue drawValue)
		{
			return CreateLineEnd(tagName, drawValue.ln.tailEnd_type, drawValue.ln.tailEnd_w, drawValue.ln.tailEnd_len);
		}

		private CT_lineEnd CreateLineEnd(string tagName, string type, string w, string len)
		{
			var objLineEnd = new CT_lineEnd();
			objLineEnd.type = new XlsxBaseAttr();
			objLineEnd.w = new XlsxBaseAttr();
			objLineEnd.len = new XlsxBaseAttr();
			objLineEnd.SetParent(this, tagName);
			AppendDefaultNodeList(null, objLineEnd);

			// 値の無い属性は書き出されない
			objLineEnd.type.value = type;
			objLineEnd.w.value = w;
			objLineEnd.len.value = len;
			// All three attributes are always registered, even when their value is null.
			objLineEnd.LearnAttribute("type", null, objLineEnd.type);
			objLineEnd.LearnAttribute("w", null, objLineEnd.w);
			objLineEnd.LearnAttribute("len", null, objLineEnd.len);

			SetModify();
			return objLineEnd;
		}
	}
}

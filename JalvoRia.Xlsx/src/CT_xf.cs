/*
 * Represents one cell format entry and keeps two forms of it in step: the XML attributes with
 * their alignment and protection children, and an XFKey value used for comparison. GetElementData
 * reads the XML and then calls TagToKey to fill xfKey. KeyToTag goes the other way and builds the
 * attributes and children from a filled xfKey for a new format. Attributes that are not fields,
 * and unknown children, stay in the generic lists.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// セル書式（cellXfs/xf、cellStyleXfs/xf）
	/// </summary>
	internal class CT_xf : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr numFmtId;
		internal XlsxBaseAttr fontId;
		internal XlsxBaseAttr fillId;
		internal XlsxBaseAttr borderId;
		internal XlsxBaseAttr xfId;
		internal XlsxBaseAttr applyNumberFormat;
		internal XlsxBaseAttr applyFont;
		internal XlsxBaseAttr applyFill;
		internal XlsxBaseAttr applyBorder;
		internal XlsxBaseAttr applyAlignment;
		internal XlsxBaseAttr applyProtection;

		// c_ChildNodeMember
		internal CT_alignment alignment;
		internal CT_protection protection;

		internal int orgTblNo = -1;
		/// <summary>
		/// This is the comparable form of this format. TagToKey fills it after reading, and
		/// KeyToTag reads it when building the XML.
		/// </summary>
		internal XFKey xfKey = new XFKey();

		public CT_xf()
		{
		}

		public CT_xf(XmlReader reader, XlsxBase parent)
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
					this.alignment = null;
					this.protection = null;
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
						case "numFmtId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.numFmtId, reader);
							break;
						case "fontId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.fontId, reader);
							break;
						case "fillId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.fillId, reader);
							break;
						case "borderId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.borderId, reader);
							break;
						case "xfId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.xfId, reader);
							break;
						case "applyNumberFormat":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.applyNumberFormat, reader);
							break;
						case "applyFont":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.applyFont, reader);
							break;
						case "applyFill":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.applyFill, reader);
							break;
						case "applyBorder":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.applyBorder, reader);
							break;
						case "applyAlignment":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.applyAlignment, reader);
							break;
						case "applyProtection":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.applyProtection, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement == false)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement)
					{ break;}

					if (reader.NodeType == XmlNodeType.Element)
					{
						switch (reader.Name)
						{
							// c_ChildNodeMaker
							case "alignment":	// ㋒CT_alignment
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_alignment>(ref this.alignment, reader);
								break;

							// c_ChildNodeMaker
							case "protection":	// ㋒CT_protection
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_protection>(ref this.protection, reader);
								break;

							// c_ChildNode_AnyMaker
							default:
								this.AppendDefaultNodeList(reader, null, -1, false);
								break;
						}
					}
				}
			}

			// The key is built only after every attribute and child has been read, because its
			// alignment and protection parts come from the child nodes.
			TagToKey();

			return true;
		}

		/// <summary>
		/// Only the literal values "1" and "true" count as true. "TRUE", "on" or a missing
		/// attribute all give false.
		/// </summary>
		private static bool IsTrue(XlsxBaseAttr attr)
		{
			return XlsxBaseAttr.IsValid(attr) && (attr.value == "1" || attr.value == "true");
		}

		internal void TagToKey()
		{
			// If a value does not parse, TryParse sets the key field to 0. If the attribute is
			// missing, the field keeps its previous value.
			if (XlsxBaseAttr.IsValid(numFmtId)) { int.TryParse(numFmtId.value, out xfKey.numFmtId);}
			if (XlsxBaseAttr.IsValid(fontId)) { int.TryParse(fontId.value, out xfKey.fontId);}
			if (XlsxBaseAttr.IsValid(fillId)) { int.TryParse(fillId.value, out xfKey.fillId);}
			if (XlsxBaseAttr.IsValid(borderId)) { int.TryParse(borderId.value, out xfKey.borderId);}
			if (XlsxBaseAttr.IsValid(xfId)) { int.TryParse(xfId.value, out xfKey.xfId);}

			// Each apply flag is one bit: alignment 0x01, border 0x02, fill 0x04, font 0x08,
			// number format 0x10 and protection 0x20. For example, applyFont="1" together with
			// applyFill="true" gives 0x0C.
			xfKey.ApplyFlags = 0;
			if (IsTrue(applyAlignment)) { xfKey.ApplyFlags |= 0x01;}
			if (IsTrue(applyBorder)) { xfKey.ApplyFlags |= 0x02;}
			if (IsTrue(applyFill)) { xfKey.ApplyFlags |= 0x04;}
			if (IsTrue(applyFont)) { xfKey.ApplyFlags |= 0x08;}
			if (IsTrue(applyNumberFormat)) { xfKey.ApplyFlags |= 0x10;}
			if (IsTrue(applyProtection)) { xfKey.ApplyFlags |= 0x20;}

			if (alignment != null)
			{ alignment.alignmentKey.CopyTo(ref xfKey.alignmentKey);}

			// Any protection child sets valid to 1, even when it has no attributes. locked is
			// written to the key only when that attribute exists. hidden is always set, to 0 when
			// the attribute is absent.
			if (protection != null)
			{
				xfKey.protectionKey.valid = 1;
				if (XlsxBaseAttr.IsValid(protection.locked))
				{ xfKey.protectionKey.locked = IsTrue(protection.locked) ? 1 : 0;}
				xfKey.protectionKey.hidden = IsTrue(protection.hidden) ? 1 : 0;
			}
		}

		/// <summary>
		/// Creates the attribute with the given value, registers it under attrName in this node's
		/// attribute list and returns it so the caller can store it in the matching field.
		/// </summary>
		private XlsxBaseAttr CreateAttribute(string attrName, string value)
		{
			XlsxBaseAttr attr = new XlsxBaseAttr();
			attr.value = value;
			LearnAttribute(attrName, null, attr, false, -1);
			return attr;
		}

		// xfKey から属性と子要素を作る（新しいセル書式用）
		internal void KeyToTag()
		{
			numFmtId = CreateAttribute("numFmtId", xfKey.numFmtId.ToString());
			fontId = CreateAttribute("fontId", xfKey.fontId.ToString());
			fillId = CreateAttribute("fillId", xfKey.fillId.ToString());
			borderId = CreateAttribute("borderId", xfKey.borderId.ToString());
			// cellStyleXfs の xf は xfId を持たない
			if (parent == null || string.Compare(parent.nodeName, "cellStyleXfs") != 0)
			{ xfId = CreateAttribute("xfId", xfKey.xfId.ToString());}

			// Only flags that are set produce an apply attribute, and its value is always "1". A
			// cleared flag creates nothing.
			if ((xfKey.ApplyFlags & 0x10) != 0) { applyNumberFormat = CreateAttribute("applyNumberFormat", "1");}
			if ((xfKey.ApplyFlags & 0x08) != 0) { applyFont = CreateAttribute("applyFont", "1");}
			if ((xfKey.ApplyFlags & 0x04) != 0) { applyFill = CreateAttribute("applyFill", "1");}
			if ((xfKey.ApplyFlags & 0x02) != 0) { applyBorder = CreateAttribute("applyBorder", "1");}
			if ((xfKey.ApplyFlags & 0x01) != 0) { applyAlignment = CreateAttribute("applyAlignment", "1");}
			if ((xfKey.ApplyFlags & 0x20) != 0) { applyProtection = CreateAttribute("applyProtection", "1");}

			// 子要素の順序は alignment, protection
			if (AlignmentKey.Compare(xfKey.alignmentKey, new AlignmentKey()) != 0)
			{
				alignment = new CT_alignment();
				alignment.SetParent(this, "alignment");
				xfKey.alignmentKey.CopyTo(ref alignment.alignmentKey);
				alignment.KeyToTag();
				AppendDefaultNodeList(null, alignment, -1, false);
			}

			// locked is always written as "1" or "0", and hidden is written only when it is set.
			// For example, locked 0 with hidden 1 gives locked="0" hidden="1".
			if (xfKey.protectionKey.valid != 0)
			{
				protection = new CT_protection();
				protection.SetParent(this, "protection");
				protection.locked = new XlsxBaseAttr();
				protection.locked.value = (xfKey.protectionKey.locked != 0) ? "1" : "0";
				protection.LearnAttribute("locked", null, protection.locked, false, -1);
				if (xfKey.protectionKey.hidden != 0)
				{
					protection.hidden = new XlsxBaseAttr();
					protection.hidden.value = "1";
					protection.LearnAttribute("hidden", null, protection.hidden, false, -1);
				}
				AppendDefaultNodeList(null, protection, -1, false);
			}

			// Marks the format as changed so that the new attributes and children are written out.
			SetModify();
		}
	}
}

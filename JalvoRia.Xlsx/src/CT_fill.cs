/*
 * Represents one fill element and keeps a FillKey that flattens its patternFill, imageFill and
 * gradientFill children into comparable values. Parsing fills the key from whichever children were
 * read. The Create methods go the other way: each builds a child node from a FillDefine, appends
 * it and marks this fill modified. Compare is the equality test CT_fills uses to find a fill by
 * key, and orgTblNo records the fill's position in the parent list so a lookup can return it.
 */
using System.Globalization;
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 指定表单及其关联格式使用的填充图样。
	/// </summary>
	internal class CT_fill : XlsxBase
	{
		// c_ChildNodeMember
		internal CT_gradientFill gradientFill;
		internal CT_imageFill imageFill;
		internal CT_patternFill patternFill;

		/// <summary>
		/// Position in the owning list of fills; it stays -1 until a lookup in CT_fills assigns it.
		/// </summary>
		internal int orgTblNo = -1;
		/// <summary>
		/// Flattened key read by Compare; it starts as a fresh FillKey and may be replaced by a
		/// caller's key object.
		/// </summary>
		internal FillKey fillKey = new FillKey();

		public CT_fill()
		{
		}

		public CT_fill(XmlReader reader, XlsxBase parent)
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
					this.gradientFill = null;
					this.imageFill = null;
					this.patternFill = null;
				}
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Children are read first and the key is built only after the loop, so the key reflects
		/// every child that was present.
		/// </summary>
		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);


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
						case "gradientFill":	// ㋒CT_gradientFill
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_gradientFill>(ref this.gradientFill, reader);
							break;

						// c_ChildNodeMaker
						case "imageFill":	// ㋒CT_imageFill
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_imageFill>(ref this.imageFill, reader);
							break;

						// c_ChildNodeMaker
						case "patternFill":	// ㋒CT_patternFill
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_patternFill>(ref this.patternFill, reader);
							break;

						// c_ChildNode_AnyMaker
						default:
							this.AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}

			// Key members are set only for attributes that pass IsValid or for colors that exist;
			// the others keep the FillKey defaults.
			if (patternFill != null)
			{
				if (XlsxBaseAttr.IsValid(patternFill.patternType))
				{ fillKey.attr.patternType = ST_PatternType.GetIndex(patternFill.patternType.value);}

				if (patternFill.bgColor != null)
				{ fillKey.attr.bgcol = patternFill.bgColor.colorDefine;}

				if (patternFill.fgColor != null)
				{ fillKey.attr.fgcol = patternFill.fgColor.colorDefine;}
			}
			
			if (imageFill != null)
			{
				// A texture or imageId that is not an integer sets its key member to 0 through
				// TryParse.
				if (XlsxBaseAttr.IsValid(imageFill.texture))
				{ int.TryParse(imageFill.texture.value, out fillKey.attr.texture);}

				if (XlsxBaseAttr.IsValid(imageFill.imageId))
				{ int.TryParse(imageFill.imageId.value, out fillKey.attr.imageId);}
			}

			if (gradientFill != null)
			{
				if (XlsxBaseAttr.IsValid(gradientFill.type)) { fillKey.attr.gradientFillType = ST_GradientType.GetIndex(gradientFill.type.value);}
				// Gradient numbers are parsed with the invariant culture, so "0.5" reads as 0.5
				// whatever the process culture is, and a failed parse stores 0.
				if (XlsxBaseAttr.IsValid(gradientFill.left)) { double.TryParse(gradientFill.left.value, NumberStyles.Float, CultureInfo.InvariantCulture, out fillKey.attr.left);}
				if (XlsxBaseAttr.IsValid(gradientFill.right)) { double.TryParse(gradientFill.right.value, NumberStyles.Float, CultureInfo.InvariantCulture, out fillKey.attr.right);}
				if (XlsxBaseAttr.IsValid(gradientFill.top)) { double.TryParse(gradientFill.top.value, NumberStyles.Float, CultureInfo.InvariantCulture, out fillKey.attr.top);}
				if (XlsxBaseAttr.IsValid(gradientFill.bottom)) { double.TryParse(gradientFill.bottom.value, NumberStyles.Float, CultureInfo.InvariantCulture, out fillKey.attr.bottom);}
				if (XlsxBaseAttr.IsValid(gradientFill.degree)) { double.TryParse(gradientFill.degree.value, NumberStyles.Float, CultureInfo.InvariantCulture, out fillKey.attr.degree);}
			}

			return true;
		}

        /// <summary>
        /// Builds a patternFill child from fillDefine with only the parts that are set: patternType
        /// when its index is above 0, and each color whose validFlgs is nonzero. The node is
        /// appended and the fill marked modified, but the caller still has to assign the returned
        /// node to the typed field.
        /// </summary>
        internal CT_patternFill CreatePatternFill(FillDefine fillDefine)
        {
            CT_patternFill ct_patternFill = new CT_patternFill();
            ct_patternFill.SetParent(this, "patternFill");

            if (fillDefine.patternType > 0)
            {
                if (ct_patternFill.patternType == null)
                { ct_patternFill.patternType = new XlsxBaseAttr();}
                ct_patternFill.patternType.value = ST_PatternType.GetName(fillDefine.patternType);
                ct_patternFill.LearnAttribute("patternType", null, ct_patternFill.patternType, false, -1);
            }

            if (fillDefine.fgcol.validFlgs != 0)
            {ct_patternFill.fgColor = ct_patternFill.CreateColor(fillDefine.fgcol, "fgColor");}

            if (fillDefine.bgcol.validFlgs != 0)
            { ct_patternFill.bgColor = ct_patternFill.CreateColor(fillDefine.bgcol, "bgColor");}

            // Passing a null reader together with a node appends a child that is already built
            // instead of parsing one.
            this.AppendDefaultNodeList(null, ct_patternFill, -1, false);

            this.SetModify();

            return ct_patternFill;
        }

        /// <summary>
        /// Works like CreatePatternFill: imageId is written only when above 0 and texture only when
        /// nonzero, so imageId 2 with texture 0 gives imageId="2" alone.
        /// </summary>
        internal CT_imageFill CreateImageFill(FillDefine fillDefine)
        {
            CT_imageFill ct_imageFill = new CT_imageFill();
            ct_imageFill.SetParent(this, "imageFill");

            if (fillDefine.imageId > 0)
            {
                if (ct_imageFill.imageId == null)
                { ct_imageFill.imageId = new XlsxBaseAttr();}
                ct_imageFill.imageId.value = fillDefine.imageId.ToString();
                ct_imageFill.LearnAttribute("imageId", null, ct_imageFill.imageId, false, -1);
            }

            if (fillDefine.texture != 0)
            {
                if (ct_imageFill.texture == null)
                { ct_imageFill.texture = new XlsxBaseAttr();}
                ct_imageFill.texture.value = fillDefine.texture.ToString();
                ct_imageFill.LearnAttribute("texture", null, ct_imageFill.texture, false, -1);
            }

            this.AppendDefaultNodeList(null, ct_imageFill, -1, false);
            this.SetModify();

            return ct_imageFill;
        }

        /// <summary>
        /// When gradientFillType is above 0, writes type and always left, right, top and bottom,
        /// but degree only if it is nonzero; with type 0 the gradientFill node is appended with no
        /// attributes.
        /// </summary>
        internal CT_gradientFill CreateGradientFill(FillDefine fillDefine)
        {
            CT_gradientFill ct_gradientFill = new CT_gradientFill();
            ct_gradientFill.SetParent(this, "gradientFill");

            if (fillDefine.gradientFillType > 0)
            {
                if (ct_gradientFill.type == null)
                { ct_gradientFill.type = new XlsxBaseAttr();}
                ct_gradientFill.type.value = ST_GradientType.GetName(fillDefine.gradientFillType);
                ct_gradientFill.LearnAttribute("type", null, ct_gradientFill.type, false, -1);

                // The f9 format with the invariant culture gives nine decimals and a dot
                // separator, so 0.5 becomes "0.500000000" and 1 becomes "1.000000000".
                string workstring = string.Format(CultureInfo.InvariantCulture, "{0:f9}", fillDefine.left);
                if (ct_gradientFill.left == null)
                { ct_gradientFill.left = new XlsxBaseAttr();}
                ct_gradientFill.left.value = workstring;
                ct_gradientFill.LearnAttribute("left", null, ct_gradientFill.left, false, -1);

                workstring = string.Format(CultureInfo.InvariantCulture, "{0:f9}", fillDefine.right);
                if (ct_gradientFill.right == null)
                { ct_gradientFill.right = new XlsxBaseAttr();}
                ct_gradientFill.right.value = workstring;
                ct_gradientFill.LearnAttribute("right", null, ct_gradientFill.right, false, -1);

                workstring = string.Format(CultureInfo.InvariantCulture, "{0:f9}", fillDefine.top);
                if (ct_gradientFill.top == null)
                { ct_gradientFill.top = new XlsxBaseAttr();}
                ct_gradientFill.top.value = workstring;
                ct_gradientFill.LearnAttribute("top", null, ct_gradientFill.top, false, -1);

                workstring = string.Format(CultureInfo.InvariantCulture, "{0:f9}", fillDefine.bottom);
                if (ct_gradientFill.bottom == null)
                { ct_gradientFill.bottom = new XlsxBaseAttr();}
                ct_gradientFill.bottom.value = workstring;
                ct_gradientFill.LearnAttribute("bottom", null, ct_gradientFill.bottom, false, -1);

                if (fillDefine.degree != 0)
                {
                    workstring = string.Format(CultureInfo.InvariantCulture, "{0:f9}", fillDefine.degree);
                    if (ct_gradientFill.degree == null)
                    { ct_gradientFill.degree = new XlsxBaseAttr();}
                    ct_gradientFill.degree.value = workstring;
                    ct_gradientFill.LearnAttribute("degree", null, ct_gradientFill.degree, false, -1);
                }
            }

            this.AppendDefaultNodeList(null, ct_gradientFill, -1, false);
            this.SetModify();

            return ct_gradientFill;
        }
                
        /// <summary>
        /// Returns 0 only when both colors compare equal through ColorDefine.Compare and all nine
        /// numeric members match exactly; any difference returns 1, and the result is never
        /// negative.
        /// </summary>
        internal static int Compare(CT_fill item1, CT_fill item2)
        {
            int result = ColorDefine.Compare(item1.fillKey.attr.bgcol, item2.fillKey.attr.bgcol);
            if (result != 0)
            {return 1;}
            result = ColorDefine.Compare(item1.fillKey.attr.fgcol, item2.fillKey.attr.fgcol);
            if (result != 0)
            { return 1;}

            // Doubles are compared with !=, so 0.5 and 0.500000001 count as different fills.
            if (item1.fillKey.attr.bottom != item2.fillKey.attr.bottom)
            { return 1;}
            if (item1.fillKey.attr.degree != item2.fillKey.attr.degree)
            { return 1;}
            if (item1.fillKey.attr.gradientFillType != item2.fillKey.attr.gradientFillType)
            { return 1;}

            if (item1.fillKey.attr.imageId != item2.fillKey.attr.imageId)
            { return 1;}
            if (item1.fillKey.attr.left != item2.fillKey.attr.left)
            { return 1;}
            if (item1.fillKey.attr.patternType != item2.fillKey.attr.patternType)
            { return 1;}

            if (item1.fillKey.attr.right != item2.fillKey.attr.right)
            { return 1;}
            if (item1.fillKey.attr.texture != item2.fillKey.attr.texture)
            { return 1;}
            if (item1.fillKey.attr.top != item2.fillKey.attr.top)
            { return 1;}

            return 0;
        }
    }
}

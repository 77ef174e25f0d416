/*
 * Holds a shape's properties: transform, preset geometry, the fill variants, outline and 3-D
 * settings, each in its own field. Parsing reads the bwMode attribute and ten recognised "a:"
 * children into those fields, and passes anything else to LearnAttribute or AppendDefaultNodeList.
 * The CreateSpPr methods of CT_sp and CT_pic call the Create methods here to build new children
 * from an XlsxDrawValue. Each Create method makes one child, passes it to AppendDefaultNodeList,
 * fills its attributes where it has any, and calls SetModify.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_spPr : XlsxBase
    {
        internal XlsxBaseAttr bwMode;
        internal CT_xfrm xfrm;
        internal CT_prstGeom prstGeom;
        internal CT_ext ext;
        internal CT_ln ln;
        internal CT_solidFill solidFill;
        internal XlsxBase noFill;
        internal CT_gradFill gradFill;
        internal CT_blipFill blipFill;
        internal CT_scene3d scene3d;
        internal CT_sp3d sp3d;
        /*!
		 　@brief CT_spPr
		  	@param[in]		なし
		  	@retval			xlsxset
			@new			2021/11/26
		  */
        public CT_spPr()
        {
        }

        /*!
		  　@brief CT_spPr
		  	@param[in]		reader
		  					parent
		  	@retval			なし
			@new			2021/10/26
		*/
        public CT_spPr(XmlReader reader, XlsxBase parent)
        {
			SetParent(parent);
            GetElementData(reader);
        }

		/*!
		  @brief      DBの管理領域を開放する
		  @param[in]  disposing(入力)
		  @retval     なし
		  @new        2021/11/08
		*/
		protected override void Dispose(bool disposing)
		{
			// Fields are cleared only on an explicit dispose that has not already run; the base
			// Dispose is called in every case.
			if (!disposed && disposing)
			{
				xfrm = null;
				prstGeom = null;
				ext = null;
				solidFill = null;
				ln = null;
				noFill = null;
				gradFill = null;
				blipFill = null;
				scene3d = null;
				sp3d = null;
			}
			base.Dispose(disposing);
		}

		/*!
		  　@brief Elementからデータを取得する
		  	@param[in]		reader
		  	@retval			なし
			@new			2021/11/26
		*/
		internal override bool GetElementData(XmlReader reader)
        {
			//元のノード名を覚えておく.(出力に利用する)
			SetOriginalNodeName(reader);

			//属性の情報を保持しておく
			if (reader.HasAttributes)
			{
				// After the attributes are walked by index, the reader must return to the element.
				// IsEmptyElement is false on an attribute node, so without that step an empty
				// element would be treated as having content.
				int imax = reader.AttributeCount;
				for (int i = 0; i < imax; i++)
				{
					//属性を認識.
					reader.MoveToAttribute(i);
					switch (reader.Name)
					{
						case "bwMode": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref bwMode, reader); break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
				}
				//属性を認識したので、元のノードに戻る.
				reader.MoveToElement();
			}

			//要素を持たないタグの場合はここで終了.
			if (reader.IsEmptyElement)
			{
				return true;
			}

			//必要なデータはElementに格納されている.
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;
				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "a:xfrm"     : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_xfrm>(ref xfrm, reader); break;
						case "a:prstGeom" : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_prstGeom>(ref prstGeom, reader); break;
						case "a:ext"      : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_ext>(ref ext, reader); break;
						case "a:solidFill": GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_solidFill>(ref solidFill, reader); break;
						case "a:ln"       : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_ln>(ref ln, reader); break;
						// noFill has no dedicated class and is held as a plain XlsxBase.
						case "a:noFill"   : GET_ELEMNTDATA_MACRO_CHILD_NODE<XlsxBase>(ref noFill, reader); break;
						case "a:gradFill" : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_gradFill>(ref gradFill, reader); break;
						case "a:scene3d"  : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_scene3d>(ref scene3d, reader); break;
						case "a:blipFill" : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_blipFill>(ref blipFill, reader); break;
						case "a:sp3d"     : GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_sp3d>(ref sp3d, reader); break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		internal CT_xfrm CreateXfrm(string tagName, XlsxDrawValue drawValue)
        {
			var objXfrm = new CT_xfrm();
			objXfrm.SetParent(this, tagName);
			AppendDefaultNodeList(null, objXfrm);

            // A rotation of -1 means none, and the rot attribute is left out. Any other value,
            // such as 5400000, is written as its decimal string.
            if (drawValue.xfrm_rot != -1)
            {
                objXfrm.rot = new XlsxBaseAttr();
                objXfrm.rot.value = drawValue.xfrm_rot.ToString();
                objXfrm.LearnAttribute("rot", null, objXfrm.rot);
            }
            if (drawValue.isFlipH)
            {
                // flipH and flipV are written only when set, so inside these branches the value
                // written is always "1".
                objXfrm.flipH = new XlsxBaseAttr();
                objXfrm.flipH.value = drawValue.isFlipH ? "1" : "0";
                objXfrm.LearnAttribute("flipH", null, objXfrm.flipH);
            }
            if (drawValue.isFlipV)
            {
                objXfrm.flipV = new XlsxBaseAttr();
                objXfrm.flipV.value = drawValue.isFlipV ? "1" : "0";
                objXfrm.LearnAttribute("flipV", null, objXfrm.flipV);
            }

            // The offset and extent come last, built by the new transform itself from drawValue.
            objXfrm.off = objXfrm.CreateOff("a:off", drawValue);
            objXfrm.ext = objXfrm.CreateExt("a:ext", drawValue);

            SetModify();
			return objXfrm;
        }

        /// <summary>
        /// Returns the geometry with prst always present and an adjust-value list added after it.
        /// </summary>
        internal CT_prstGeom CreatePrstGeom(string tagName, XlsxDrawValue drawValue)
        {
			var objPrstGeom = new CT_prstGeom();
            objPrstGeom.prst = new XlsxBaseAttr();
			objPrstGeom.SetParent(this, tagName);
			AppendDefaultNodeList(null, objPrstGeom);

            // The preset name comes from ST_ShapeType.GetName applied to drawValue.ShapeType.
            objPrstGeom.prst.value = ST_ShapeType.GetName(drawValue.ShapeType);
            objPrstGeom.LearnAttribute("prst", null, objPrstGeom.prst);

            objPrstGeom.avLst = objPrstGeom.CreateAvLst("a:avLst", drawValue);

            SetModify();
            return objPrstGeom;
        }

        internal CT_solidFill CreateSolidFill(string tagName, XlsxDrawValue drawValue)
        {
            var objSolidFill = new CT_solidFill();
            objSolidFill.SetParent(this, tagName);
            AppendDefaultNodeList(null, objSolidFill);

            // The color comes from drawValue.solidFill. A non-empty srgbClr_val gives an RGB color
            // child; otherwise a scheme color child is built from drawValue.
            if (!string.IsNullOrEmpty(drawValue.solidFill.srgbClr_val))
            {
                objSolidFill.srgbClr = objSolidFill.CreateSrgbClr("a:srgbClr", drawValue.solidFill.srgbClr_val);
            }
            else
            {
                objSolidFill.schemeClr = objSolidFill.CreateSchemeClr("a:schemeClr", drawValue);
            }


            SetModify();
            return objSolidFill;
        }


        /// <summary>
        /// noFill is an empty element, so only the node itself is created.
        /// </summary>
        internal XlsxBase CreateNoFill(string tagName, XlsxDrawValue drawValue)
        {
            var objNoFill = new XlsxBase();
            objNoFill.SetParent(this, tagName);
            AppendDefaultNodeList(null, objNoFill);

            SetModify();
            return objNoFill;
        }

        /// <summary>
        /// Returns the outline with the w and cmpd attributes always present.
        /// </summary>
        internal CT_ln CreateLn(string tagname, XlsxDrawValue pDrawValue)
        {
            var objLn = new CT_ln();
            objLn.w = new XlsxBaseAttr();
            objLn.cmpd = new XlsxBaseAttr();
            objLn.SetParent(this, tagname);
            objLn.SetParent(this, tagname);
            AppendDefaultNodeList(null, objLn);

            // A width of 0 or less falls back to 9525: ln.w 0 gives "9525", and ln.w 19050 gives
            // "19050". The compound type falls back to "sng" in the same way; otherwise
            // ST_CompoundLine.GetName supplies the name.
            objLn.w.value = ((pDrawValue.ln.w <= 0) ? 9525 : pDrawValue.ln.w).ToString();
            objLn.cmpd.value = (pDrawValue.ln.cmpd <= 0) ? "sng" : ST_CompoundLine.GetName(pDrawValue.ln.cmpd);
            objLn.LearnAttribute("w", null, objLn.w);
            objLn.LearnAttribute("cmpd", null, objLn.cmpd);

            // As with the shape fill, the outline gets either noFill or solidFill, chosen by
            // ln.isNoFill.
            if (pDrawValue.ln.isNoFill)
            {
                objLn.noFill = objLn.CreateNoFill("a:noFill", pDrawValue);
            }
            else
            {
                objLn.solidFill = objLn.CreateSolidFill("a:solidFill", pDrawValue);

                // When the line color is a scheme color, a shade child is added and its val is
                // forced to "50000". The attribute object is created first if CreateShade left it
                // null.
                if (objLn.solidFill.schemeClr != null)
                {
                    objLn.solidFill.schemeClr.shade = objLn.solidFill.schemeClr.CreateShade("a:shade");

                    if (objLn.solidFill.schemeClr.shade.val == null)
                    {
                        objLn.solidFill.schemeClr.shade.val = new XlsxBaseAttr();
                    }
                    objLn.solidFill.schemeClr.shade.val.value = "50000";
                }
            }

            // Dash style, head end and tail end are each added only when the matching drawValue.ln
            // string is non-empty.
            if (!string.IsNullOrEmpty(pDrawValue.ln.prstDash))
            {
                objLn.prstDash = objLn.CreatePrstDash("a:prstDash", pDrawValue);
            }
            if (!string.IsNullOrEmpty(pDrawValue.ln.headEnd_type))
            {
                objLn.headEnd = objLn.CreateHeadEnd("a:headEnd", pDrawValue);
            }
            if (!string.IsNullOrEmpty(pDrawValue.ln.tailEnd_type))
            {
                objLn.tailEnd = objLn.CreateTailEnd("a:tailEnd", pDrawValue);
            }

            SetModify();
            return objLn;
        }
    }
}

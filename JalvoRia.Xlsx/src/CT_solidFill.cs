/*
 * Reads a solid fill element and builds new colour children for it. No attributes map to fields
 * here. The colour child, of one of six kinds, is stored in the field matching its tag; scrgbClr
 * has its own class and the rest use CT_schemeClr. CreateSchemeClr and CreateSrgbClr each append a
 * new CT_schemeClr with a single val attribute and mark this fill modified. The caller stores the
 * result.
 */
using System.Collections.Generic;
using System.Xml;

using XlsxAttrs = System.Collections.Generic.SortedDictionary<string, JalvoRia.Xlsx.XlsxBaseAttr>;
using XlsxNodes = System.Collections.Generic.List<JalvoRia.Xlsx.XlsxBase>;
using WsdtAttrs = System.Collections.Generic.SortedDictionary<JalvoRia.Xlsx.xlsxWsdtKeys, string>;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// <solidFill> 有効メソッド GetElementData
	/// </solidFill>
	internal class CT_solidFill : XlsxBase
	{
		
		#region メンバー
        internal CT_schemeClr hslClr;
        internal CT_schemeClr prstClr;
        internal CT_schemeClr schemeClr;
        internal CT_scrgbClr scrgbClr;
        internal CT_schemeClr srgbClr;
        internal CT_schemeClr sysClr;

		#region 用語定義
		// @メンバー
		// @@#[attributes] GetElementDataでXMLから読み込んだ属性値
		// @@#[optionnodes] GetElementDataでXMLから読み込んだ分岐ノード
		// @プロパティ
		#endregion
		#endregion
		
		#region 継承
		public CT_solidFill()
		{
		}
		public CT_solidFill(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
        protected override void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                if(disposing)
                {
                	if(hslClr != null) hslClr = null;
                	if(prstClr != null) prstClr = null;
                	if(schemeClr != null) schemeClr = null;
                	if(scrgbClr != null) scrgbClr = null;
                	if(srgbClr != null) srgbClr = null;
                	if(sysClr != null) sysClr = null;
 
                }
            }
            base.Dispose (disposing);
        }
		#endregion

		#region メソッド
        #region カテゴリー情報取得
        internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);
			
            // Every attribute is learned generically, because the class maps none to fields.
            if (reader.HasAttributes)
			{
                int attrCount = reader.AttributeCount;
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
                }
                reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while(reader.Read())
				{
					if(reader.NodeType == XmlNodeType.EndElement) break;
					if(reader.NodeType != XmlNodeType.Element)  continue;
					switch(reader.Name)
					{
						// The cases are listed in a different order from the fields, but that does
						// not matter: each child is matched by its own tag name as it is met.
						case "a:srgbClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref srgbClr, reader);						
							break;
						case "a:hslClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref hslClr, reader);						
							break;
						case "a:prstClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref prstClr, reader);						
							break;
						case "a:schemeClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref schemeClr, reader);						
							break;
						case "a:scrgbClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_scrgbClr>(ref scrgbClr, reader);						
							break;
						case "a:sysClr":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_schemeClr>(ref sysClr, reader);						
							break;
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}
        #endregion
        internal CT_schemeClr CreateSchemeClr(string tagName, XlsxDrawValue drawValue)
        {
            CT_schemeClr rc = new CT_schemeClr();
			rc.val = new XlsxBaseAttr();
			rc.SetParent(this, tagName);
            // The child joins this fill's generic list, not one of the colour fields.
            this.AppendDefaultNodeList(null, rc);

			rc.val.value = "lt1"; // value="lt1" 背景色
			// The default is replaced only when drawValue is given and its scheme colour index is
			// positive. A null drawValue, or an index of 0 or below, keeps "lt1"; an index of 5
			// becomes ST_SchemeColorVal.GetName(5).
			if (drawValue != null && drawValue.solidFill.schemeClr_val > 0)
			{
				rc.val.value = ST_SchemeColorVal.GetName(drawValue.solidFill.schemeClr_val);
			}

			rc.LearnAttribute("val", null, rc.val);

			this.SetModify();
			return rc;
        }
		
        /// <summary>
        /// Builds an srgbClr child using the CT_schemeClr class; the string s is copied into val
        /// unchanged.
        /// </summary>
        internal CT_schemeClr CreateSrgbClr(string tagName, string s)
        {
            CT_schemeClr rc = new CT_schemeClr();
			rc.val = new XlsxBaseAttr();
			rc.SetParent(this, tagName);
            this.AppendDefaultNodeList(null, rc);

			rc.val.value = s;

			rc.LearnAttribute("val", null, rc.val);

			// Flags this fill as changed after the new child is attached.
			this.SetModify();
			return rc;
        }
		
		#endregion		
	}
}

/*
 * Reads a preset dash element. Its val attribute is stored in a field and any other attributes are
 * learned; the element has no child loop.
 */
using System.Collections.Generic;
using System.Xml;

using XlsxAttrs = System.Collections.Generic.SortedDictionary<string, JalvoRia.Xlsx.XlsxBaseAttr>;
using XlsxNodes = System.Collections.Generic.List<JalvoRia.Xlsx.XlsxBase>;
using WsdtAttrs = System.Collections.Generic.SortedDictionary<JalvoRia.Xlsx.xlsxWsdtKeys, string>;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// <CT_prstDash> 有効メソッド GetElementData
	/// </CT_prstDash>
	internal class CT_prstDash : XlsxBase
	{
		#region メンバー
        /// <summary>
        /// Holds the val attribute, or null when the element has none.
        /// </summary>
        internal XlsxBaseAttr val; // ST_PresetLineDashVal

		#region 用語定義
		// @メンバー
		// @@#[attributes] GetElementDataでXMLから読み込んだ属性値
		// @@#[optionnodes] GetElementDataでXMLから読み込んだ分岐ノード
		// @プロパティ
		#endregion
		#endregion
		
		#region 継承
		public CT_prstDash() {}
		public CT_prstDash(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
		#endregion

		#region メソッド
        #region カテゴリー情報取得
        internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);
			
            if (reader.HasAttributes)
			{
                int attrCount = reader.AttributeCount;
                for (int i=0; i<attrCount; ++i)
				{
                    reader.MoveToAttribute(i);
                    switch(reader.Name)
					{
						// Only "val" is mapped; other attribute names, including prefixed ones, go
						// to LearnAttribute.
						case "val":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref val, reader);
                            break;
						default:
							LearnAttribute(reader.Name, reader.Value);
							break;
					}
                }
                reader.MoveToElement();
			}
			// No child loop: the reader is left on this element when parsing ends.
			return true;
		}
        #endregion
		#endregion		
	}
}

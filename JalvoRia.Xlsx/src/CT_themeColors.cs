/*
 * Parses a themeColors element exactly as CT_indexedColors parses indexedColors, adding no members
 * of its own.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    
	/// <summary>
	/// 表单中当前颜色方案的列表代码。
	/// </summary>
    internal class CT_themeColors : CT_indexedColors
	{
		public CT_themeColors()
		{
		}

		public CT_themeColors(XmlReader reader, XlsxBase parent)
            : base(reader, parent)
		{
		}
	}
}

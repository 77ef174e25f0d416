/*
 * Streams a theme part once, finds its first clrScheme element and stores the RGB of each
 * recognized scheme color into book.themeSchemeColorVal. SetColor also copies the four light and
 * dark colors into their bg and tx alias slots.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// テーマ（xl/theme/theme1.xml）の配色をツリーを作らずに直接読み、XlsxBookData.themeSchemeColorVal に入れる
	/// </summary>
	internal class DirectImportTheme
	{
		internal bool ImportTheme(XmlReader reader, XlsxBookData book)
		{
			if (reader == null)
			{
				return false;
			}

			int schemeDepth = -1;		// clrScheme の深さ
			int index = -1;				// 読んでいる色（dk1、accent1 など）
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{
					// Reaching the end tag of clrScheme stops reading, so only the first color
					// scheme is used; until one is found schemeDepth is -1, which no element depth
					// matches.
					if (reader.Depth == schemeDepth)
					{
						break;
					}
					continue;
				}
				if (reader.NodeType != XmlNodeType.Element)
				{
					continue;
				}

				if (schemeDepth < 0)
				{
					if (reader.LocalName == "clrScheme")
					{
						schemeDepth = reader.Depth;
					}
				}
				else if (reader.Depth == schemeDepth + 1)
				{
					// Each direct child of clrScheme names a color slot; a negative index makes
					// the color element below it be skipped.
					index = ST_SchemeColorVal.GetIndex(reader.LocalName);
				}
				else if (reader.Depth == schemeDepth + 2 && index >= 0)
				{
					// srgbClr は val、sysClr は lastClr
					string rgb = reader.GetAttribute(reader.LocalName == "sysClr" ? "lastClr" : "val");
					if (rgb != null)
					{
						SetColor(book, index, (int)XlsxShared.hexToUint(rgb));
					}
				}
			}
			// Also returns true when the part has no clrScheme; nothing is written in that case.
			return true;
		}

		// 色と、その別名（bg1=lt1、tx1=dk1、bg2=lt2、tx2=dk2）
		private static void SetColor(XlsxBookData book, int index, int rgb)
		{
			// Example: an lt1 of FFFFFF is written to both the lt1 slot and the bg1 slot.
			book.themeSchemeColorVal[index] = rgb;
			string alias = null;
			switch (ST_SchemeColorVal.GetName(index))
			{
				case "lt1": alias = "bg1"; break;
				case "dk1": alias = "tx1"; break;
				case "lt2": alias = "bg2"; break;
				case "dk2": alias = "tx2"; break;
			}
			if (alias != null)
			{
				book.themeSchemeColorVal[ST_SchemeColorVal.GetIndex(alias)] = rgb;
			}
		}
	}
}

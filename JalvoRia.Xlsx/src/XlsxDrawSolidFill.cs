namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// a:solidFill の値
	// schemeClr_val は ST_SchemeColorVal のインデックス (0 は未設定)
	// alpha / lumMod / lumOff / shade は 1/1000 % 単位
	internal class XlsxDrawSolidFill
	{
		internal int schemeClr_val;
		internal int schemeClr_alpha_val;
		internal int schemeClr_lumMod_val;
		internal int schemeClr_lumOff_val;
		internal int schemeClr_shade_val;
		internal string srgbClr_val;
		internal int srgbClr_alpha_val;
	}
	/*----------------------------------------------------------------------*/
}

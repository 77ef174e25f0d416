namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// xdr:style の a:lnRef / a:fillRef / a:effectRef / a:fontRef の値
	// idx: スタイル行列のインデックス, r g b: a:scrgbClr,
	// schemeClr_val: a:schemeClr の ST_SchemeColorVal インデックス (0 は未設定)
	internal class XlsxDrawStyle_Ref
	{
		internal int idx;
		internal int r;
		internal int g;
		internal int b;
		internal int schemeClr_val;
	}
	/*----------------------------------------------------------------------*/
}

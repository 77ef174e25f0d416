/*
 * An anchor corner where every field starts at -1, so an anchor read without xdr:to can be told
 * apart from column or row 0.
 */
namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// 図形のアンカー位置 (xdr:from / xdr:to)
	// 列・行は0始まり、オフセットはEMU。-1 は未設定 (xdr:to の無いアンカー)
	internal class XlsxDrawPos
	{
		internal int col = -1;
		internal int colOff = -1;
		internal int row = -1;
		internal int rowOff = -1;
	}
	/*----------------------------------------------------------------------*/
}

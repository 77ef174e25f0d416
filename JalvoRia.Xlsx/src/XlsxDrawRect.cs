/*
 * Has the same four anchor fields as XlsxDrawPos but no -1 defaults, so an unread field holds 0,
 * which is a valid column or row.
 */
namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// xdr:from / xdr:to から読み込んだ位置 (列・行は0始まり、オフセットはEMU)
	internal class XlsxDrawRect
	{
		internal int col;
		internal int colOff;
		internal int row;
		internal int rowOff;
	}
	/*----------------------------------------------------------------------*/
}

/*
 * Numbering starts at 1, so a field of this type left at its default 0 matches none of the named
 * kinds.
 */
namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// 描画オブジェクトの種類 (xdr:pic, xdr:sp, xdr:cxnSp, xdr:graphicFrame, xdr:grpSp)
	internal enum XlsxDrawType
	{
		Picture = 1,
		Shape = 2,
		Connect = 3,
		GraphicFrame = 4,
		Group = 5,
	}
	/*----------------------------------------------------------------------*/
}

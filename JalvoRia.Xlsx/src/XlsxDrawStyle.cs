/*
 * Groups the four style references of xdr:style. Each reference object is created with the style,
 * so a new instance can be filled or read without null checks.
 */
namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// xdr:style の値
	internal class XlsxDrawStyle
	{
		internal XlsxDrawStyle_Ref lnRef = new XlsxDrawStyle_Ref();
		internal XlsxDrawStyle_Ref fillRef = new XlsxDrawStyle_Ref();
		internal XlsxDrawStyle_Ref effectRef = new XlsxDrawStyle_Ref();
		internal XlsxDrawStyle_Ref fontRef = new XlsxDrawStyle_Ref();
	}
	/*----------------------------------------------------------------------*/
}

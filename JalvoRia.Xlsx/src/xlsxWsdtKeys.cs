namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// 属性キー (WsdtAttrs = SortedDictionary<xlsxWsdtKeys, string> のキー)
	internal enum xlsxWsdtKeys
	{
	}
	/*----------------------------------------------------------------------*/
}

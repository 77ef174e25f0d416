namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// シートの printerSettings パート (xl/printerSettings/printerSettingsN.bin)
	// 中身は Windows の DEVMODE 構造体 (ドライバ拡張部を含む)
	internal class XlsxPrinterSettingsBin
	{
		internal byte[] data;
		internal uint size;
	}
	/*----------------------------------------------------------------------*/
}

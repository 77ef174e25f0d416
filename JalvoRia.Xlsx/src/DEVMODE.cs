using System.Runtime.InteropServices;

namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// Windows の DEVMODEW 構造体の先頭部分
	// (GlobalLock した HDEVMODE から Marshal.PtrToStructure で読む)
	// dmFields(72) 以降は XlsxPrinterSettingsBin.data をオフセットで読み書きする
	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
	internal struct DEVMODE
	{
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
		internal string dmDeviceName;
		internal ushort dmSpecVersion;
		internal ushort dmDriverVersion;
		internal ushort dmSize;
		internal ushort dmDriverExtra;
	}
	/*----------------------------------------------------------------------*/
}

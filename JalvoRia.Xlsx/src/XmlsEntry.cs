/*
 * Holds one package part: its full path and bare name, zip entry info, its bytes (or none once
 * released), its XML state and optional temporary files.
 */
using JalvoRia.Compression.Libs.zlib;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Xlsx
{
	internal class XmlsEntry : XlsxDisposable
	{
		internal string					fullName;		// フルパス
		internal string					fileName;		// ファイル名

		internal unz_file_info			fileInfo =new unz_file_info ();	// zipファイル情報

		internal byte []				fileData;		// ファイルバッファ
		internal uint					fileDataSize;	// サイズ

		internal XlsxXml				xlsxXml	=new XlsxXml ();	// XML情報
		internal string					temporaryPath;	// 解凍したパスへ置く
		internal TemporaryFile			searchStream;
		internal StreamMode				streamMode;

		public XmlsEntry (
		)
		{
			// Defaults to deflate, so SaveXmlx compresses parts created in code.
			fileInfo.compression_method	=Zlib.Z_DEFLATED;
		}
		protected override void Dispose (bool disposing)
		{
			if (!(disposed)) {
				if (disposing) {
					if (xlsxXml != null && xlsxXml.temporaryFile != null)
						xlsxXml.temporaryFile.Dispose ();
					if (streamMode == StreamMode.ON_MEMORY_HIBRID && searchStream != null)
						searchStream.Dispose ();
				}
				disposed	=true;
			}
		}
	}
}

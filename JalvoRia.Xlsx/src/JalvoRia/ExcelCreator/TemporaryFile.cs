/*
 * Wraps one temporary file: Create picks a name once, either from Path.GetTempFileName or as a
 * random name under temporaryPath, and opens it read-write, Close releases only the stream, and
 * Dispose closes it and then tries to delete the file. Position, Seek, Read and Write pass
 * straight to the open stream, so they need Create to have run first.
 */
using System;
using System.IO;

using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator
{
	// 一時ファイル。Closeしてもファイルは残り、Disposeで削除する。
	internal class TemporaryFile : XlsxDisposable
	{
		private string			temporaryPath;		// 置き場所 (nullなら既定の一時フォルダ)
		private string			fileName;
		private FileStream		stream;

		public TemporaryFile (
			string		tempPath
		)
		{
			temporaryPath	=tempPath;
		}
		protected override void Dispose (bool disposing)
		{
			if (!(disposed)) {
				if (disposing)
					Close ();
				// A failed delete is swallowed, so Dispose never throws from here, and disposed is
				// still set.
				try {
					if (fileName != null)
						File.Delete (fileName);
				}
				catch {
					// 他で開いたままなら削除できないので残す
				}
				disposed	=true;
			}
		}

		// 一時ファイルを作って読み書き用に開く
		internal void Create (
			bool		deleteOnClose
		)
		{
			if (fileName == null) {
				if (String.IsNullOrEmpty (temporaryPath))
					fileName	=Path.GetTempFileName ();
				else
					fileName	=Path.Combine (temporaryPath, Path.GetRandomFileName ());
			}
			// Create can be called again: the name is kept, any old stream is closed, and
			// FileMode.Create truncates the same file to zero length.
			Close ();
			stream	=new FileStream (fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read, 4096,
									deleteOnClose ? FileOptions.DeleteOnClose : FileOptions.None);
		}
		// ストリームを閉じる (ファイルは残す)
		internal void Close (
		)
		{
			if (stream != null)
				stream.Dispose ();
			stream	=null;
		}
		internal string GetFileName (
		)
		{
			return (fileName);
		}

		internal long Position
		{
			get { return (stream.Position); }
		}
		internal long Seek (
			long			offset,
			SeekOrigin		origin
		)
		{
			return (stream.Seek (offset, origin));
		}
		internal int Read (
			byte []		buffer,
			int			count
		)
		{
			return (stream.Read (buffer, 0, count));
		}
		internal void Write (
			byte []		buffer,
			int			count
		)
		{
			stream.Write (buffer, 0, count);
		}
	}
}

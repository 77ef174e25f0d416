/*
 * Owns an enhanced metafile handle given to the constructor; disposing deletes it with
 * DeleteEnhMetaFile, so the caller must not delete it separately.
 */
using System;
using System.Runtime.InteropServices;

namespace JalvoRia.ExcelCreator.Xlsx
{
	public class Henhmetafile : IDisposable
	{
		protected bool disposed;
		private IntPtr metafile;

		[DllImport("gdi32.dll")]
		private static extern bool DeleteEnhMetaFile(IntPtr hEnhMetaFile);

		public Henhmetafile()
		{
			metafile = IntPtr.Zero;
		}

		public Henhmetafile(IntPtr hEnhMetafile)
		{
			metafile = hEnhMetafile;
		}

		public void Dispose()
		{
			Dispose(true);
			System.GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
					Release();
				}
				disposed = true;
			}
		}

		public IntPtr HENHMETAFILE
		{
			get { return metafile; }
		}

		/// <summary>
		/// The handle is zeroed after deleting, so a later call finds nothing to free.
		/// </summary>
		private void Release()
		{
			if (metafile != IntPtr.Zero)
			{
				DeleteEnhMetaFile(metafile);
			}
			metafile = IntPtr.Zero;
		}

	}
}

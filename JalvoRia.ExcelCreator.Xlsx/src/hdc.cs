/*
 * Owns a GDI device context handle for drawing or measuring. The printer-name constructor falls
 * back from a display DC to a printer DC to a memory DC, keeping the first non-zero handle; the
 * parameterless constructor holds none. Release deletes the handle with DeleteDC, and Dispose
 * calls Release.
 */
using System;
using System.Runtime.InteropServices;

namespace JalvoRia.ExcelCreator.Xlsx
{
	public class Hdc : IDisposable
	{
		protected bool disposed;
		private IntPtr hdc;

		[DllImport("gdi32.dll")]
		private static extern IntPtr CreateDC(string driver, string device, string output, IntPtr initData);
		[DllImport("gdi32.dll")]
		private static extern IntPtr CreateCompatibleDC(IntPtr hdc);
		[DllImport("gdi32.dll")]
		private static extern bool DeleteDC(IntPtr hdc);

		public Hdc()
		{
			hdc = IntPtr.Zero;
		}

		public Hdc(string printerName)
		{
			// 画面DCの取得を試みる
			if (printerName == null || printerName.Length == 0)
			{
				hdc = CreateDC("DISPLAY", null, null, IntPtr.Zero);
			}
			
			// 失敗したらプリンタDCの取得を試みる
			if (hdc == IntPtr.Zero)
			{
				hdc = CreateDC(null, printerName, null, IntPtr.Zero);
			}
			
			// 失敗したら互換性のあるメモリDCを作る
			if (hdc == IntPtr.Zero)
			{
				// IntPtr.Zero makes the memory DC compatible with the current screen.
				hdc = CreateCompatibleDC(IntPtr.Zero);
			}
		}
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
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
		public IntPtr HDC
		{
			get { return hdc; }
		}

		/// <summary>
		/// The handle is zeroed even when nothing was deleted, so calling Release again, or Dispose
		/// afterwards, does nothing further.
		/// </summary>
		public void Release()
		{
			if (hdc != IntPtr.Zero)
			{
				DeleteDC(hdc);
			}
			hdc = IntPtr.Zero;
		}

	}
}

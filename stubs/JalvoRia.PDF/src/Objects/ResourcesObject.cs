// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): the fonts and pictures a document's pages share.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Security.Cryptography;

namespace JalvoRia.PDF.Objects
{
	/// <summary>Fonts and pictures shared by the pages of a document.</summary>
	public class ResourcesObject
	{
		internal string[] embedFonts;
		Dictionary<string, ImageObject> images = new Dictionary<string, ImageObject>();

		/// <summary>
		/// Names of the fonts embedded whole. Every other font is embedded as a subset of the
		/// glyphs used, so the text shows alike on every reader.
		/// </summary>
		public string[] EmbedFonts
		{
			set { embedFonts = value; }
		}

		/// <summary>
		/// The image object for the picture: the same bytes give the same object, so a picture
		/// drawn on many pages is stored once. With disableTransparent the picture counts as
		/// opaque. The object is tied to ib for the drawing that follows.
		/// </summary>
		public ImageObject GetImageObject(ImageBinary ib, bool disableTransparent)
		{
			string key;
			using (MD5 md5 = MD5.Create())
			{
				key = Convert.ToBase64String(md5.ComputeHash(ib.data)) + disableTransparent;
			}
			ImageObject io;
			if (!images.TryGetValue(key, out io))
			{
				Image image = ib.ReadImage();
				io = new ImageObject(!disableTransparent && (image is Metafile || HasAlpha(image)));
				ib.CloseImage();
				images.Add(key, io);
			}
			ib.imageObject = io;
			return io;
		}

		/// <summary>
		/// Adds the transparency mask of a transparent picture to the resources, so it is drawn
		/// with its transparent parts; returns the image object to draw.
		/// </summary>
		public ImageObject AddImageResource(ImageBinary ib, ImageObject io)
		{
			io.mask = true;
			ib.imageObject = io;
			return io;
		}

		/// <summary>Whether a pixel of the bitmap is not fully opaque.</summary>
		static bool HasAlpha(Image image)
		{
			if (!Image.IsAlphaPixelFormat(image.PixelFormat) && (image.Flags & (int)ImageFlags.HasAlpha) == 0)
			{
				return false;
			}
			using (Bitmap bitmap = new Bitmap(image))
			{
				BitmapData data = bitmap.LockBits(new Rectangle(Point.Empty, bitmap.Size), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
				try
				{
					byte[] row = new byte[bitmap.Width * 4];
					for (int y = 0; y < bitmap.Height; y++)
					{
						System.Runtime.InteropServices.Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length);
						for (int x = 3; x < row.Length; x += 4)
						{
							if (row[x] != 255)
							{
								return true;
							}
						}
					}
					return false;
				}
				finally
				{
					bitmap.UnlockBits(data);
				}
			}
		}
	}
}

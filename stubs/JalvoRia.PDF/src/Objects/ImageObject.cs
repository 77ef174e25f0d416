// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): a picture of the document, made into a PDFsharp image.
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using PdfSharp.Drawing;

namespace JalvoRia.PDF.Objects
{
	/// <summary>
	/// A picture stored once in the document however often it is drawn. Its transparency is
	/// kept (as a soft mask) only after the resources' AddImageResource; otherwise it is laid
	/// on white.
	/// </summary>
	public class ImageObject
	{
		/// <summary>How a picture is compressed in the file.</summary>
		public enum ImageType
		{
			Flate,                          // 可逆（zip 圧縮）
			Jpeg,                           // JPEG（非可逆、写真向き）
		}

		ImageType embedFormat;
		bool transparent;
		internal bool mask;
		XImage made;
		ImageType madeFormat;
		bool madeMask;
		Size madeSize;

		internal ImageObject(bool transparent)
		{
			this.transparent = transparent;
		}

		/// <summary>Compression of the picture from its next drawing on.</summary>
		public ImageType EmbedFormat
		{
			set { embedFormat = value; }
		}

		/// <summary>The picture has transparent parts (an alpha channel, or a metafile's background).</summary>
		public bool TransparentImage
		{
			get { return transparent; }
		}

		/// <summary>
		/// The PDFsharp image for the picture, made again only when the compression, the mask
		/// or (for a metafile, drawn as a bitmap of metafileSize pixels) the size changed.
		/// A transparent picture is never made JPEG, which has no transparency.
		/// </summary>
		internal XImage GetXImage(ImageBinary ib, Size metafileSize)
		{
			Image image = ib.ReadImage();
			try
			{
				Size size = image is Metafile ? metafileSize : image.Size;
				if (made != null && madeFormat == embedFormat && madeMask == mask && madeSize == size)
				{
					return made;
				}
				bool jpeg = embedFormat == ImageType.Jpeg && !mask;
				MemoryStream ms = new MemoryStream();
				if (jpeg && image.RawFormat.Guid == ImageFormat.Jpeg.Guid)
				{
					ms.Write(ib.data, 0, ib.data.Length);
				}
				else
				{
					using (Bitmap bitmap = new Bitmap(size.Width, size.Height, mask ? PixelFormat.Format32bppArgb : PixelFormat.Format24bppRgb))
					{
						using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bitmap))
						{
							g.Clear(mask ? Color.Transparent : Color.White);
							g.DrawImage(image, 0, 0, size.Width, size.Height);
						}
						bitmap.Save(ms, jpeg ? ImageFormat.Jpeg : ImageFormat.Png);
					}
				}
				ms.Position = 0;
				made = XImage.FromStream(ms);
				madeFormat = embedFormat;
				madeMask = mask;
				madeSize = size;
				return made;
			}
			finally
			{
				ib.CloseImage();
			}
		}
	}
}

// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): the bytes of a picture and their type.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using JalvoRia.PDF.Objects;

namespace JalvoRia.PDF
{
	/// <summary>
	/// A picture given as its file bytes (BMP, PNG, JPEG, GIF, EMF...) and the System.Drawing
	/// type to read them as (typeof(Metafile) for EMF/WMF, any other for a bitmap).
	/// </summary>
	public class ImageBinary
	{
		internal byte[] data;
		internal Type type;
		/// <summary>The image object that the document's resources gave for this picture.</summary>
		internal ImageObject imageObject;
		Image image;
		MemoryStream stream;

		public ImageBinary(byte[] data, Type type)
		{
			this.data = data;
			this.type = type;
		}

		/// <summary>Reads the picture; it stays usable until CloseImage.</summary>
		public Image ReadImage()
		{
			stream = new MemoryStream(data);
			if (type == typeof(Metafile))
				image = new Metafile(stream);
			else
				image = new Bitmap(stream);
			return image;
		}

		/// <summary>Releases the picture that ReadImage returned.</summary>
		public void CloseImage()
		{
			image.Dispose();
			stream.Dispose();
			image = null;
		}
	}
}

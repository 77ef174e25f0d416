/*
 * Holds an image's bytes and type with its sheet number, position, offsets and size for placing
 * it.
 */
using System;

namespace JalvoRia.ExcelCreator.Xlsx
{
	public class CanvasImage
	{
		public Type imageType;
		public byte[] imageBinary;
		public int x;
		public int y;
		public int sheetNo;
		public int offsetX;
		public int offsetY;
		public int width;
		public int height;
	}
}

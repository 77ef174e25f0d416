using System.Drawing;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 図形の文字列
	/// </summary>
	public struct ShapeText
	{
		/// <summary>Document の中の文字列の区間情報の位置（-1:文字列なし）</summary>
		public long pos;
		/// <summary>横位置（CellAttrInfo.alc と同じ）</summary>
		public short alcH;
		/// <summary>縦位置（CellAttrInfo.alcV と同じ）</summary>
		public short alcV;
		/// <summary>文字の方向（0:横 90:左回転 180:右回転 255:縦書き）</summary>
		public short alcO97;
		/// <summary>余白（0.1mm、X:左 Y:上 Width:右 Height:下）</summary>
		public Rectangle margin;
	}
}

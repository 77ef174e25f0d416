using System.Drawing;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 1 セル（結合セルは結合範囲）の描画データ
	/// </summary>
	public struct CellData
	{
		/// <summary>セルの範囲（X:先頭列 Y:先頭行 Width:最終列 Height:最終行）</summary>
		public Rectangle start;
		/// <summary>描画位置（ピクセル、X,Y:左上 Width,Height:右下、View が計算する）</summary>
		public Rectangle end;
		/// <summary>Document の中のセルデータの位置（属性番号、区間数、文字列の区間情報）</summary>
		public long pos;
	}
}

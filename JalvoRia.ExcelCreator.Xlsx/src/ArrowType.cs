namespace JalvoRia.ExcelCreator
{
	/// <summary>
	/// 矢印の種類と大きさ（ShapeLine.arrowStyleS/E の下位 4 ビット、arrowSizeS/E の幅のビット）
	/// </summary>
	public enum ArrowType
	{
		/// <summary>なし</summary>
		None = 0,
		/// <summary>三角（triangle）</summary>
		Flat = 1,
		/// <summary>鋭い矢印（stealth）</summary>
		Stealth = 2,
		/// <summary>ひし形（diamond）</summary>
		Diamond = 3,
		/// <summary>円（oval）</summary>
		Oval = 4,
		/// <summary>開いた矢印（arrow）</summary>
		OpenArrow = 5,
		/// <summary>中（幅のビット 0x10、長さは 0x40）</summary>
		LargeLong = 0x10,
		/// <summary>大（幅のビット 0x20、長さは 0x80）</summary>
		BigShort = 0x20,
	}
}

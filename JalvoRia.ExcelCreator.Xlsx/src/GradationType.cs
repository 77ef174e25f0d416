namespace JalvoRia.ExcelCreator
{
	/// <summary>
	/// グラデーションの種類（ビット 5-7）と軸の角度（ビット 20-21）
	/// </summary>
	public enum GradationType
	{
		/// <summary>横（上から下へ）</summary>
		GRADATION_TYPE_1 = 0x20,
		/// <summary>縦（左から右へ）</summary>
		GRADATION_TYPE_2 = 0x40,
		/// <summary>斜め上（左上から右下へ）</summary>
		GRADATION_TYPE_3 = 0x60,
		/// <summary>斜め下（右上から左下へ）</summary>
		GRADATION_TYPE_4 = 0x80,
		/// <summary>角から（左上の角から）</summary>
		GRADATION_TYPE_5 = 0xA0,
		/// <summary>中央から</summary>
		GRADATION_TYPE_6 = 0xC0,

		/// <summary>0 度</summary>
		AXIS_ANGLE_0P = 0x000000,
		/// <summary>90 度</summary>
		AXIS_ANGLE_90P = 0x100000,
		/// <summary>180 度</summary>
		AXIS_ANGLE_180P = 0x200000,
		/// <summary>270 度</summary>
		AXIS_ANGLE_270P = 0x300000,
	}
}

namespace JalvoRia.ExcelCreator
{
	/// <summary>
	/// xls の図形の種類（OfficeArtFSP のレコードヘッダの先頭 16 ビット：図形の種類（MSOSPT）&lt;&lt; 4 | 2）
	/// </summary>
	public enum xlsShapeType
	{
		SHAPE_FREE = 0 << 4 | 2,                // フリーフォーム（NotPrimitive）
		SHAPE_RECTANGLE = 1 << 4 | 2,           // 四角形
		SHAPE_PARANTHESIS = 2 << 4 | 2,         // 角丸四角形
		SHAPE_OVAL = 3 << 4 | 2,                // 楕円
		SHAPE_DIAMOND = 4 << 4 | 2,             // ひし形
		SHAPE_TRIANGLE = 5 << 4 | 2,            // 二等辺三角形
		SHAPE_RIGHTTRIANGLE = 6 << 4 | 2,       // 直角三角形
		SHAPE_PARALLELOGRAM = 7 << 4 | 2,       // 平行四辺形
		SHAPE_TRAPEZOID = 8 << 4 | 2,           // 台形
		SHAPE_REGPOLYGNON = 9 << 4 | 2,         // 六角形
		SHAPE_OCTAGON = 10 << 4 | 2,            // 八角形
		SHAPE_CROSS = 11 << 4 | 2,              // 十字形
		SHAPE_PRISM = 16 << 4 | 2,              // 直方体
		SHAPE_LINE = 20 << 4 | 2,               // 直線（322）
		SHAPE_PCRIB = 21 << 4 | 2,              // ブローチ（Plaque）
		SHAPE_CYLINDER = 22 << 4 | 2,           // 円柱（Can）
		SHAPE_ISOSPENTAGON = 56 << 4 | 2,       // 五角形
		SHAPE_MEMO = 65 << 4 | 2,               // メモ（FoldedCorner）
		SHAPE_FRMAME = 84 << 4 | 2,             // 額縁（Bevel）
		SHAPE_BRACKET_LEFT = 85 << 4 | 2,       // 左大かっこ
		SHAPE_BRACKET_RIGHT = 86 << 4 | 2,      // 右大かっこ
		SHAPE_BRACKET_IN_OUT = 185 << 4 | 2,    // 大かっこ（BracketPair）
		SHAPE_BRACE_IN_OUT = 186 << 4 | 2,      // 中かっこ（BracePair）
		SHAPE_TEXTBOX = 202 << 4 | 2,           // テキストボックス
	}
}

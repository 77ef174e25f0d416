namespace JalvoRia.Xlsx
{
	/// <summary>
	/// XlsxCellValue が運ぶ値の種類
	/// </summary>
	internal enum XlsxCellValueType
	{
		Clear,		// 値を消す
		InitValue,	// v を消す
		XFNO,		// 値なし（書式だけ）
		Long,		// lVal
		Int64,		// i64Val
		Double,		// dblVal
		Boolean,	// bVal
		String,		// s
		DateString,	// s（日付文字列）
		FormulaV,	// s = 数式, dblVal = 結果
		FormulaS,	// s = 数式, strVal = 結果
		Error,		// エラー値
	}
}

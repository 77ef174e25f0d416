namespace JalvoRia.Xlsx
{
	/// <summary>
	/// CT_c と XlsxCore の間でやり取りするセルの値
	/// </summary>
	internal class XlsxCellValue
	{
		internal XlsxCellValueType valueType;
		internal string s;			// 文字列, 数式
		internal string strVal;		// 数式の結果（文字列）
		internal double dblVal;
		internal int lVal;
		internal long i64Val;
		internal bool bVal;
		internal int xfno = -1;		// -1 : 指定なし
		internal bool isNonValueTag;	// 数式の v を書かない
	}
}

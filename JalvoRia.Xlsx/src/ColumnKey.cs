namespace JalvoRia.Xlsx
{
	/// <summary>
	/// CT_cols.CreateColumn で作る列の範囲と設定（-1 は変更なし）
	/// </summary>
	internal class ColumnKey
	{
		internal int min;
		internal int max;
		internal double width = -1;
		internal int style = -1;
		internal bool deleteThisData;	// 範囲の列の定義を消す
	}
}

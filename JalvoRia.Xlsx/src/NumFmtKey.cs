namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 表示形式(numFmt)の検索キー
	/// </summary>
	internal class NumFmtKey
	{
		internal int numFmtId;			// 0以下は未指定（formatCode で探す）
		internal string formatCode;
	}
}

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// セルスタイル(cellStyle)の検索キー
	/// </summary>
	internal class CellStyleKey
	{
		internal string name;			// スタイル名（これで探す）
		internal int xfId;				// 追加する時の cellStyleXfs の番号
	}
}

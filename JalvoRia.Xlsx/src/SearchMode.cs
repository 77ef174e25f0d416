namespace JalvoRia.Xlsx
{
	/// <summary>
	/// SortArray.BinarySearch の探索モード
	/// </summary>
	internal enum SearchMode
	{
		// 一致した位置（なければ -1）
		Default = 0,
		// 一致した位置だけを探す（Default と同じ）
		FindOnly = Default,
		// 挿入位置（より大きい最初の位置、なければ -1）
		FindOfNext,
		// 一致する並びの先頭（なければより大きい最初の位置）
		FindOfStartPos,
	}
}

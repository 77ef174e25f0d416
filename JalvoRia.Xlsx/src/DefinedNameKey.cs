namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 名前の定義(definedName)の検索キー（CT_definedNames.SearchDefinedNameNo）
	/// </summary>
	internal class DefinedNameKey
	{
		internal string name;					// 名前（大文字小文字は区別しない）
		internal int localSheetId = -1;			// シートの位置、-1 はブック全体
		internal bool createMode;				// 見つからなければ作成する
		internal string areas;					// 作成時の参照範囲
		internal string comment;				// 作成時のコメント
	}
}

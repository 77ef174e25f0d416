namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 描画の補助
	/// </summary>
	public static class ExTools
	{
		/// <summary>
		/// 標準フォントの行の高さの基準（300dpi のピクセル）。View は行高（ポイント）に
		/// これを掛けて 409 で割るので、最大の行高 409 ポイントの高さを返す。
		/// </summary>
		/// <param name="point">標準フォントのポイント（1/10）</param>
		public static int GetFontHeight(int point)
		{
			// Excel の行高はフォントに関係なくポイント単位なので、point によらない
			return Tools.Round5(409 * 300, 72);
		}
	}
}

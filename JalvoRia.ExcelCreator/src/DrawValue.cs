namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 図形（画像・直線・図形・テキストボックス）の描画情報
    /// </summary>
    public class DrawValue
    {
        /// <summary>
        /// 線の色（0xRRGGBB）
        /// </summary>
        public int lineColor;
        /// <summary>
        /// 線の太さ（EMU）
        /// </summary>
        public int lineWeight;
        /// <summary>
        /// 線種（下位4ビット:ST_PresetLineDashValues の番号+1、0 は実線　ビット4以上:ST_CompoundLine の番号）
        /// </summary>
        public int lineStyle;
        /// <summary>
        /// 線なし
        /// </summary>
        public bool islnNoFill;
        /// <summary>
        /// 始点の矢印（ビット0-3:ST_LineEndTypes　ビット4-5:幅　ビット6-7:長さ（ST_LineEndSizes））
        /// </summary>
        public int arrowTypeS;
        /// <summary>
        /// 終点の矢印（arrowTypeS と同じ形式）
        /// </summary>
        public int arrowTypeE;
        /// <summary>
        /// 塗りつぶしの色（0xRRGGBB）
        /// </summary>
        public int fillColor;
        /// <summary>
        /// 塗りつぶしなし
        /// </summary>
        public bool isNoFill;
        /// <summary>
        /// フォント名
        /// </summary>
        public string fontName;
        /// <summary>
        /// フォントサイズ（1/100ポイント）
        /// </summary>
        public int fontPoint;
        /// <summary>
        /// 文字色（0xRRGGBB）
        /// </summary>
        public int fontColor;
        /// <summary>
        /// フォントスタイル（1:太字 2:斜体）
        /// </summary>
        public int fontStyle;
        /// <summary>
        /// 下線（ST_CompoundLine の番号）
        /// </summary>
        public int fontULine;
        /// <summary>
        /// 文字の方向（ST_TextVerticalType の番号）
        /// </summary>
        public int textVertical;
        /// <summary>
        /// 文字の垂直位置（ST_TextAnchoringType の番号）
        /// </summary>
        public int textAnchor;
        /// <summary>
        /// 文字の水平位置（ST_TextAlignType の番号）
        /// </summary>
        public int textAlign;
    }
}

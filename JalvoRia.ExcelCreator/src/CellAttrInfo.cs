namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// セルの属性情報（XF 番号から GetAttr が設定する）
    /// </summary>
    public struct CellAttrInfo
    {
        /// <summary>
        /// 横位置（0:標準 1:左 2:中央 3:右 4:繰り返し 5:両端揃え 6:選択範囲内で中央 7:均等割り付け）
        /// </summary>
        public short alc;
        /// <summary>
        /// 縦位置（0:上 1:中央 2:下 3:両端揃え 4:均等割り付け）
        /// </summary>
        public short alcV;
        /// <summary>
        /// 文字の方向（0:回転角度 trot 1:縦書き）
        /// </summary>
        public short alcO;
        /// <summary>
        /// 回転角度（textRotation）
        /// </summary>
        public short trot;
        /// <summary>
        /// 折り返して全体を表示する
        /// </summary>
        public short fWrap;
        /// <summary>
        /// 縮小して全体を表示する
        /// </summary>
        public short fShrinkToFit;
        /// <summary>
        /// セル結合
        /// </summary>
        public short fMergeCell;
        /// <summary>
        /// インデント
        /// </summary>
        public short cIndent;
        /// <summary>
        /// 表示形式番号
        /// </summary>
        public short ifmt;
        /// <summary>
        /// フォント番号
        /// </summary>
        public short ifnt;
        /// <summary>
        /// 塗りつぶしパターン（ST_PatternType の番号-1、1:塗りつぶし）
        /// </summary>
        public short fls;
        /// <summary>
        /// 前景色（COLORREF）
        /// </summary>
        public int icvFore;
        /// <summary>
        /// 背景色（COLORREF）
        /// </summary>
        public int icvBack;
        /// <summary>
        /// 左罫線の色（COLORREF）
        /// </summary>
        public int icvLeft;
        /// <summary>
        /// 上罫線の色（COLORREF）
        /// </summary>
        public int icvTop;
        /// <summary>
        /// 右罫線の色（COLORREF）
        /// </summary>
        public int icvRight;
        /// <summary>
        /// 下罫線の色（COLORREF）
        /// </summary>
        public int icvBottom;
        /// <summary>
        /// 斜線の色（COLORREF）
        /// </summary>
        public int icvDiag;
        /// <summary>
        /// 左罫線の線種（BorderStyle の線種番号）
        /// </summary>
        public short dgLeft;
        /// <summary>
        /// 上罫線の線種
        /// </summary>
        public short dgTop;
        /// <summary>
        /// 右罫線の線種
        /// </summary>
        public short dgRight;
        /// <summary>
        /// 下罫線の線種
        /// </summary>
        public short dgBottom;
        /// <summary>
        /// 斜線の線種
        /// </summary>
        public short dgDiag;
        /// <summary>
        /// 斜線の向き（1:右下がり 2:右上がり 3:両方）
        /// </summary>
        public short grbitDiag;
        /// <summary>
        /// ロック
        /// </summary>
        public short fLocked;
        /// <summary>
        /// 数式を表示しない
        /// </summary>
        public short fHidden;
    }
}

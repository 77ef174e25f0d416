namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 条件付き書式で設定される書式（dxf）
    /// </summary>
    public class Formatting
    {
        /// <summary>
        /// 太字（0／1）
        /// </summary>
        public int b;
        /// <summary>
        /// 斜体（0／1）
        /// </summary>
        public int i;
        /// <summary>
        /// 取消線（0／1）
        /// </summary>
        public int strike;
        /// <summary>
        /// 下線（0:なし 1:一重 2:二重）
        /// </summary>
        public int u;
        /// <summary>
        /// 文字色のパレット番号
        /// </summary>
        public uint indexed;
        /// <summary>
        /// 文字色が自動
        /// </summary>
        public bool _auto;
        /// <summary>
        /// 文字色のテーマ番号
        /// </summary>
        public uint theme;
        /// <summary>
        /// 文字色の明るさ
        /// </summary>
        public double tint;
        /// <summary>
        /// 文字色（COLORREF）
        /// </summary>
        public uint rgb;
        /// <summary>
        /// 表示形式番号
        /// </summary>
        public short ifmt;
        /// <summary>
        /// 表示形式
        /// </summary>
        public string formatCode;
        /// <summary>
        /// 塗りつぶしパターン（ST_PatternType の番号-1、指定なしは -1）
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
        /// ロック
        /// </summary>
        public short fLocked;
        /// <summary>
        /// 数式を表示しない
        /// </summary>
        public short fHidden;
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
    }
}

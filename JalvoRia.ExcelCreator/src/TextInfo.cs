using System.Drawing;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 文字列の区間情報（ヘッダー／フッター、セル文字列の書式付き区間）
    /// </summary>
    public class TextInfo
    {
        /// <summary>
        /// 文字列
        /// </summary>
        public string text;
        /// <summary>
        /// フォント名
        /// </summary>
        public string fontName;
        /// <summary>
        /// フォントサイズ
        /// </summary>
        public double fontPoint;
        /// <summary>
        /// フォントスタイル（1:太字 2:斜体 4:取消線 8:上付き 16:下付き）
        /// </summary>
        public byte fontStyle;
        /// <summary>
        /// 下線（0:なし 1:一重 2:二重）
        /// </summary>
        public byte fontULine;
        /// <summary>
        /// 文字色（パレット番号）
        /// </summary>
        public int fontColor;
        /// <summary>
        /// 文字色（RGB）
        /// </summary>
        public Color textColor;
    }
}

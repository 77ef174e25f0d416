using System.Collections.Generic;
using System.Drawing;
using JalvoRia.ExcelCreator;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 1 シート分の描画データ（Document.SetViewData が読み、View.MakeItem が配置を計算する）
	/// </summary>
	public class ViewData
	{
		/// <summary>シート番号</summary>
		public int sheetNo;
		/// <summary>シート名</summary>
		public string sheetName;
		/// <summary>表示するシートか（非表示のシートは出力しない）</summary>
		public bool isVisible;

		/// <summary>標準フォント名</summary>
		public string defFontName;
		/// <summary>標準フォントのポイント</summary>
		public double defFontPoint;
		/// <summary>標準フォントのスタイル（TextInfo.fontStyle と同じビット）</summary>
		public int defFontStyle;
		/// <summary>標準フォントの下線</summary>
		public int defFontULine;

		/// <summary>用紙の向き（0:横 それ以外:縦）</summary>
		public int orientation;
		/// <summary>拡大縮小率（%）</summary>
		public int scale;
		/// <summary>ページの順序（1:左から右 0:上から下）</summary>
		public int order;
		/// <summary>ページ中央（1:水平 2:垂直）</summary>
		public int center;
		/// <summary>用紙の大きさ（縦置きの幅・高さ、0.1mm）</summary>
		public Size paperInfo;
		/// <summary>用紙の幅（0.1mm）</summary>
		public int paperWidthOrg;
		/// <summary>用紙の高さ（0.1mm）</summary>
		public int paperHeightOrg;
		/// <summary>用紙の幅（ピクセル、MakeItem が計算する）</summary>
		public int paperWidth;
		/// <summary>用紙の高さ（ピクセル、MakeItem が計算する）</summary>
		public int paperHeight;
		/// <summary>余白（mm、X:左 Y:上 Width:右 Height:下）</summary>
		public Rectangle marginOrg;
		/// <summary>余白（ピクセル、MakeItem が計算する）</summary>
		public Rectangle marginArea;
		/// <summary>ヘッダーの余白（0.1mm）</summary>
		public int headerOrg;
		/// <summary>フッターの余白（0.1mm）</summary>
		public int footerOrg;
		/// <summary>ヘッダーの余白（ピクセル）</summary>
		public int headerMargin;
		/// <summary>フッターの余白（ピクセル）</summary>
		public int footerMargin;
		/// <summary>ヘッダー文字列（&amp;L &amp;C &amp;R 形式）</summary>
		public string headerString;
		/// <summary>フッター文字列</summary>
		public string footerString;

		/// <summary>列幅（1/256 文字）</summary>
		public int[] widthOrg;
		/// <summary>行高（1/100 ポイント）</summary>
		public int[] heightOrg;
		/// <summary>列幅（ピクセル）</summary>
		public int[] cellWidth;
		/// <summary>行高（ピクセル）</summary>
		public int[] cellHeight;
		/// <summary>列の改ページ（次のページの先頭列、最後は列数）</summary>
		public List<int> breakV = new List<int>();
		/// <summary>行の改ページ（次のページの先頭行、最後は行数）</summary>
		public List<int> breakH = new List<int>();
		/// <summary>印刷範囲（X:先頭列 Y:先頭行 Width:最終列 Height:最終行、負は全体）</summary>
		public Rectangle[] printAreas;
		/// <summary>出力するページ（"1-3,5" 形式、空は全ページ）</summary>
		public string area;

		/// <summary>ページの範囲（X:先頭列 Y:先頭行 Width:最終列 Height:最終行）</summary>
		public List<Rectangle> pageRect = new List<Rectangle>();
		/// <summary>ページ数</summary>
		public int pageRectCount;
		/// <summary>配置の計算が終わった</summary>
		public bool isComplete;
		/// <summary>中央揃えのずれ（ピクセル）</summary>
		public Point offset;

		/// <summary>セル数</summary>
		public int dataCount;
		/// <summary>セル（行、列の順）</summary>
		public CellData[] cellData;
		/// <summary>セルの属性（CellData の属性番号で引く）</summary>
		public CellAttrInfo[] attrInfo;

		/// <summary>図形数</summary>
		public int shapeCount;
		/// <summary>図形</summary>
		public List<ShapeInfo> shapeInfo = new List<ShapeInfo>();
	}
}

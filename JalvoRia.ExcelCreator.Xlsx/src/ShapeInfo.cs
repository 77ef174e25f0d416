using System;
using System.Drawing;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 図形の描画データ
	/// </summary>
	public class ShapeInfo
	{
		/// <summary>位置（X:始点列 Y:始点行 Width:終点列 Height:終点行）</summary>
		public Rectangle rect;
		/// <summary>セル内のずれ（96dpi のピクセル、X,Y:始点 Width,Height:終点）</summary>
		public Rectangle rectRelative;
		/// <summary>図形の種類（xlsxShapeType、xls は xlsShapeType）</summary>
		public int shapeType;
		/// <summary>描画方法（1:画像 2:図形 3:コネクタ）</summary>
		public int drawType;
		/// <summary>回転角度（度）</summary>
		public int angle;
		/// <summary>左右反転</summary>
		public bool flipH;
		/// <summary>上下反転</summary>
		public bool flipV;
		/// <summary>調整点 1（21600 分率）</summary>
		public int yellowPoint1;
		/// <summary>調整点 2（21600 分率）</summary>
		public int yellowPoint2;
		/// <summary>画像</summary>
		public byte[] image;
		/// <summary>画像の種類（Bitmap か Metafile）</summary>
		public Type imageType;
		/// <summary>線</summary>
		public ShapeLine shapeLine;
		/// <summary>塗りつぶし</summary>
		public ShapeFill shapeFill;
		/// <summary>OLE オブジェクト</summary>
		public ShapeObject shapeObject;
		/// <summary>文字列</summary>
		public ShapeText shapeText;
	}

	/// <summary>
	/// 図形の線
	/// </summary>
	public struct ShapeLine
	{
		/// <summary>太さ（EMU、12700 で 1pt）</summary>
		public int width;
		/// <summary>線種（-1:線なし、下位 4 ビット 1:線あり、0xf0:二重線などの種類、0x3f00:破線の種類）</summary>
		public int style;
		/// <summary>線の色</summary>
		public Color foreColor;
		/// <summary>線の背景色</summary>
		public Color backColor;
		/// <summary>始点の矢印（下位 4 ビットが ArrowType）</summary>
		public byte arrowStyleS;
		/// <summary>始点の矢印の大きさ（0xc0:長さ 0x30:幅、0:小 1:中 2:大）</summary>
		public byte arrowSizeS;
		/// <summary>終点の矢印</summary>
		public byte arrowStyleE;
		/// <summary>終点の矢印の大きさ</summary>
		public byte arrowSizeE;
	}

	/// <summary>
	/// 図形の塗りつぶし
	/// </summary>
	public struct ShapeFill
	{
		/// <summary>塗りつぶしの種類（-1:なし 0:単色）</summary>
		public int style;
		/// <summary>塗りつぶしの色</summary>
		public Color foreColor;
		/// <summary>塗りつぶしの背景色</summary>
		public Color backColor;
	}

	/// <summary>
	/// 図形の OLE オブジェクト
	/// </summary>
	public struct ShapeObject
	{
		/// <summary>OLE オブジェクトの画像（拡張メタファイル、なければ null）</summary>
		public byte[] oleImage;
	}
}

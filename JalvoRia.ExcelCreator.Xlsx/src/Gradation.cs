/*
 * Holds a gradient as an ordered list of stop points and paints it by handing each band between
 * neighbouring stops to Draw.DrawGradation2. Callers add stops with Add in the order they should
 * run, set a packed type word with SetType, and then call Draw. Draw splits the type word with two
 * masks. The bits under 0xE0 pick a shape style, which is passed on as the number 1–5 or 9. The
 * bits under 0x300000 pick the axis angle, which decides whether band bounds are used as is,
 * mirrored as 100 minus the percent, or halved and placed on both sides of a centre or edge.
 */
using System.Drawing;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// グラデーションデータクラスです。
	/// </summary>
	public class Gradation
	{
		///<summary>
		/// グラデーションタイプのマスク
		///</summary>
		private const int GRADATION_TYPE_MASK = 0xE0;
		///<summary>
		/// 軸角度のマスク
		///</summary>
		private const int AXIS_ANGLE_MASK = 0x300000;
		///<summary>
		/// ストップポイント数
		///</summary>
		private int itemCount;
		///<summary>
		/// タイプ
		///</summary>
		private int gradationType;
		///<summary>
		/// 割合配列
		///</summary>
		private byte[] perArray;
		///<summary>
		/// 色配列
		///</summary>
		private System.Drawing.Color[] colorArray;
		//=======================================
		// コンストラクダ
		///<summary>
		/// コンストラクダ
		///</summary>
		public Gradation()
		{
			// A new instance has no stops, so Draw makes no calls until at least two stops are
			// added.
			this.itemCount = 0;
			this.gradationType = 0;
			// Both arrays have a fixed length of 100 and never grow, so the 101st call to Add
			// throws IndexOutOfRangeException.
			this.perArray = new byte[100];
			this.colorArray = new System.Drawing.Color[100];
		}
		//=======================================
		// グラデーション情報を追加します
		///<summary>
		/// グラデーション情報を追加します
		///</summary>
		///<param name="per">グラデーション割合(%)</param>
		///<param name="color">グラデーション色</param>
		public void Add(byte per, System.Drawing.Color color)
		{
			// The stop is written at index itemCount before the counter moves, so perArray and
			// colorArray stay aligned index for index. Stops are not sorted, which means callers
			// must add them in ascending percent order.
			this.perArray[this.itemCount] = per;
			this.colorArray[this.itemCount] = color;
			this.itemCount++;
		}
		//=======================================
		// グラデーションタイプを設定します
		///<summary>
		/// グラデーションタイプを設定します
		///</summary>
		///<param name="type">グラデーションタイプ</param>
		public void SetType(int type)
		{
			// The value is stored as given and only decoded in Draw. If it matches no style or
			// angle case, nothing is drawn.
			this.gradationType = type;
		}
		//=======================================
		// グラデーションを描画します
		///<summary>
		/// グラデーションを描画します
		///</summary>
		///<param name="draw">draw情宝章グ先</param>
		///<param name="rc">描画領域</param>
		public void Draw(JalvoRia.ExcelCreator.Xlsx.Draw draw, System.Drawing.Rectangle rc, System.Drawing.Point[] pt)
		{
			// Every loop below runs from 1 to itemCount minus 1 and pairs stop x-1 with stop x.
			// For example, three stops give two bands, and a single stop gives none.
			int		x;
			// The five styles other than GRADATION_TYPE_6 each get a style number equal to their
			// position, from 1 to 5. GRADATION_TYPE_6 is sent as 9.
			switch ((GradationType)(this.gradationType & GRADATION_TYPE_MASK)) {
			case GradationType.GRADATION_TYPE_1:
				// At angle 0, the stored percents and colours are passed in their stored order.
				switch ((JalvoRia.ExcelCreator.GradationType)(this.gradationType & AXIS_ANGLE_MASK)) {
				case GradationType.AXIS_ANGLE_0P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 1, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				// At 180 degrees, each band is mirrored and its colours are swapped. For example,
				// stops at 0 and 30 become a band from 70 to 100 that runs from the second colour
				// to the first.
				case GradationType.AXIS_ANGLE_180P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 1, 100 - this.perArray[x], 100 - this.perArray[x - 1], this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				// For style 1, every band is drawn twice around the centre at 50, at half its
				// width. For example, stops at 0 and 40 give one band from 50 to 70 and a mirrored
				// band from 30 to 50 with the colours swapped. Because the division is on
				// integers, 25/2 becomes 12.
				case GradationType.AXIS_ANGLE_90P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 1, 50 + this.perArray[x - 1] / 2, 50 + this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 1, 50 - this.perArray[x] / 2, 50 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				// For style 1 at 270 degrees, the halves are placed against the edges instead of
				// the centre. The mirrored copy runs from 100 down, and the direct copy runs from
				// 0 up to half of each percent.
				case GradationType.AXIS_ANGLE_270P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 1, 100 - this.perArray[x] / 2, 100 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 1, this.perArray[x - 1] / 2, this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				}
				break;
			// Styles 2 to 4 swap the two halved patterns of style 1. At 90 degrees they use the
			// edge-anchored layout, and at 270 degrees they use the centre-anchored layout.
			case GradationType.GRADATION_TYPE_2:
				switch ((JalvoRia.ExcelCreator.GradationType)(this.gradationType & AXIS_ANGLE_MASK)) {
				case GradationType.AXIS_ANGLE_0P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 2, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_180P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 2, 100 - this.perArray[x], 100 - this.perArray[x - 1], this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				// For stops at 0 and 40, this gives 80 to 100 with the colours reversed and then 0
				// to 20 in stored order.
				case GradationType.AXIS_ANGLE_90P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 2, 100 - this.perArray[x] / 2, 100 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 2, this.perArray[x - 1] / 2, this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_270P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 2, 50 + this.perArray[x - 1] / 2, 50 + this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 2, 50 - this.perArray[x] / 2, 50 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				}
				break;
			// Style 3 follows exactly the same bound arithmetic as style 2. Only the style number
			// passed on is different.
			case GradationType.GRADATION_TYPE_3:
				switch ((GradationType)(this.gradationType & AXIS_ANGLE_MASK)) {
				case GradationType.AXIS_ANGLE_0P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 3, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_180P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 3, 100 - this.perArray[x], 100 - this.perArray[x - 1], this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				case GradationType.AXIS_ANGLE_90P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 3, 100 - this.perArray[x] / 2, 100 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 3, this.perArray[x - 1] / 2, this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_270P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 3, 50 + this.perArray[x - 1] / 2, 50 + this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 3, 50 - this.perArray[x] / 2, 50 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				}
				break;
			// Style 4 also uses the style 2 arithmetic and passes 4.
			case GradationType.GRADATION_TYPE_4:
				switch ((GradationType)(this.gradationType & AXIS_ANGLE_MASK)) {
				case GradationType.AXIS_ANGLE_0P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 4, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_180P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 4, 100 - this.perArray[x], 100 - this.perArray[x - 1], this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				case GradationType.AXIS_ANGLE_90P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 4, 100 - this.perArray[x] / 2, 100 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 4, this.perArray[x - 1] / 2, this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_270P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 4, 50 + this.perArray[x - 1] / 2, 50 + this.perArray[x] / 2, this.colorArray[x - 1], this.colorArray[x]);
					}
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 4, 50 - this.perArray[x] / 2, 50 - this.perArray[x - 1] / 2, this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				}
				break;
			// All four angles of style 5 make identical calls, so the angle bits have no effect on
			// its output.
			case GradationType.GRADATION_TYPE_5:
				switch ((GradationType)(this.gradationType & AXIS_ANGLE_MASK)) {
				case GradationType.AXIS_ANGLE_0P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 5, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_180P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 5, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_90P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 5, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				case GradationType.AXIS_ANGLE_270P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 5, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				}
				break;
			// Style 6 handles only the 0 and 180 degree angles. The other angle values draw
			// nothing.
			case GradationType.GRADATION_TYPE_6:
				switch ((JalvoRia.ExcelCreator.GradationType)(this.gradationType & 0x300000)) {
				case GradationType.AXIS_ANGLE_0P:
					// The loop runs from the last stop down to the first, and each band is
					// mirrored with its colours swapped. For example, stops at 0, 50 and 100 are
					// drawn as 0 to 50 and then 50 to 100.
					for(x = itemCount - 1; x >= 1; x--) {
						draw.DrawGradation2(rc, pt, 9, 100 - this.perArray[x], 100 - this.perArray[x - 1], this.colorArray[x], this.colorArray[x - 1]);
					}
					break;
				// At 180 degrees, style 6 passes the stored percents straight through. This is the
				// reverse of the other styles, which mirror at 180 degrees.
				case GradationType.AXIS_ANGLE_180P:
					for(x = 1; x < this.itemCount; x++) {
						draw.DrawGradation2(rc, pt, 9, this.perArray[x - 1], this.perArray[x], this.colorArray[x - 1], this.colorArray[x]);
					}
					break;
				}
				break;
			}
			return;
		}
	}
}

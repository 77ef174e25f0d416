/*
 * Holds a rectangle as four integer fields and has no behavior of its own.
 */
namespace JalvoRia.Xlsx
{
    /// <summary>
    /// 矩形領域を保持する。
    /// </summary>
    internal class RectArea
    {
        internal int sx;
        internal int sy;
        internal int ex;
        internal int ey;

        public RectArea(){}
    }
}

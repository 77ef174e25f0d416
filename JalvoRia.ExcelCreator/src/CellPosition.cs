namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// セル位置（座標、またはセル範囲の文字列）
    /// </summary>
    public class CellPosition
    {
        /// <summary>
        /// 座標で作成する
        /// </summary>
        /// <param name="x">X位置</param>
        /// <param name="y">Y位置</param>
        public CellPosition(int x, int y)
        {
            X = x;
            Y = y;
        }

        /// <summary>
        /// セル範囲の文字列（"A1"、"A1:C3" など）で作成する
        /// </summary>
        /// <param name="cell">セル範囲</param>
        public CellPosition(string cell)
        {
            X = -1;
            Y = -1;
            Cell = cell;
        }

        /// <summary>
        /// X位置（文字列で作成したときは -1）
        /// </summary>
        public int X { get; private set; }
        /// <summary>
        /// Y位置（文字列で作成したときは -1）
        /// </summary>
        public int Y { get; private set; }
        /// <summary>
        /// セル範囲の文字列（座標で作成したときは null）
        /// </summary>
        public string Cell { get; private set; }
        /// <summary>
        /// この位置にある変数名
        /// </summary>
        public string VarName { get; set; }
    }
}

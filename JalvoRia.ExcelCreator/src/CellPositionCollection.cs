using System.Collections.Generic;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// セル位置の一覧
    /// </summary>
    public class CellPositionCollection : List<CellPosition>
    {
    }
}

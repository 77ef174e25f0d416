/*
 * Numbers the cell-format kinds consecutively from 0, so each group forms one range: fonts 0 to 4,
 * fill 5 to 7, alignment 8 to 12, Locked 13, Format 14, borders 15 to 20 and MergeCells 21.
 */
namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 設定するセル書式の種類（フォント・塗りつぶし・配置はそれぞれ連続した範囲）
    /// </summary>
    public enum CellStyles
    {
        // フォント
        FontName = 0,
        FontPoint,
        FontColor,
        FontStyle,
        FontULine,
        // 塗りつぶし
        Pattern,
        ForeColor,
        BackColor,
        // 配置
        HorizontalAlignment,
        VerticalAlignment,
        Orientation,
        WrapText,
        ShrinkToFit,
        // 保護
        Locked,
        // 表示形式
        Format,
        // 罫線
        LineLeft,
        LineTop,
        LineRight,
        LineBottom,
        LineRightUp,
        LineLeftUp,
        // セル結合
        MergeCells,
    }
}

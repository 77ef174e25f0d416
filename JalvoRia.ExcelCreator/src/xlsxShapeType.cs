/*
 * Shape types keyed by their ST_ShapeType number. Each lowercase member states a number once, and
 * the SHAPE_ names either reuse it or set their own. Aliased pairs are equal values, so SHAPE_CAN
 * == can == 74, and Enum.ToString may return either name.
 */
namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 図形の種類（ST_ShapeType の番号。0 はプリセットなし（フリーフォーム））
    /// </summary>
    public enum xlsxShapeType
    {
        triangle = 3,
        parallelogram = 7,
        trapezoid = 8,
        hexagon = 11,
        octagon = 13,
        roundRect = 26,
        plaque = 34,
        cube = 73,
        can = 74,
        foldedCorner = 82,
        bevel = 83,
        leftBracket = 90,
        rightBracket = 91,
        /// <summary>
        /// leftBrace and rightBrace have no SHAPE_ alias; only bracePair does.
        /// </summary>
        leftBrace = 92,
        rightBrace = 93,
        bracketPair = 94,
        bracePair = 95,
        plus = 131,

        /// <summary>
        /// SHAPE_FREE and SHAPE_LINE take 0 and 1, below every preset number listed here; the order
        /// of declaration does not affect the values.
        /// </summary>
        SHAPE_FREE = 0,                         // フリーフォーム（custGeom）
        SHAPE_LINE = 1,                         // 直線（line）
        SHAPE_TRIANGLE = triangle,              // 二等辺三角形
        /// <summary>
        /// Members given their own number here have no lowercase twin.
        /// </summary>
        SHAPE_RIGHTTRIANGLE = 4,                // 直角三角形（rtTriangle）
        SHAPE_RECTANGLE1 = 5,                   // 四角形（rect）
        SHAPE_DIAMOND = 6,                      // ひし形（diamond）
        SHAPE_PARALLELOGRAM = parallelogram,    // 平行四辺形
        SHAPE_TRAPEZOID = trapezoid,            // 台形
        SHAPE_PENTAGON = 10,                    // 五角形（pentagon）
        SHAPE_HEXAGON = hexagon,                // 六角形
        SHAPE_OCTAGON = octagon,                // 八角形
        SHAPE_ROUNDRECTANGLE = roundRect,       // 角丸四角形
        SHAPE_PLAQUE = plaque,                  // ブローチ
        SHAPE_ELLIPSE = 35,                     // 楕円（ellipse）
        SHAPE_CUBE = cube,                      // 直方体
        SHAPE_CAN = can,                        // 円柱
        SHAPE_FOLDEDCORNER = foldedCorner,      // メモ
        SHAPE_BEVEL = bevel,                    // 額縁
        SHAPE_LEFTBRACKET = leftBracket,        // 左大かっこ
        SHAPE_RIGHTBRACKET = rightBracket,      // 右大かっこ
        SHAPE_BRACKETPAIR = bracketPair,        // 大かっこ
        SHAPE_BRACEPAIR = bracePair,            // 中かっこ
        SHAPE_PLUS = plus,                      // 十字形
    }
}

using System;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// Line style of border element on sheet, Phonetic properties, etc.
    /// (Part4 1.22)
    /// </summary>
    internal sealed class ST_BorderStyle
    {
        private static string[] ST_BorderStyle_NameTable =
            new string[] {
                "",
                "none",
                "thin",
                "medium",
                "dashed",
                "dotted",
                "thick",
                "double",
                "hair",
                "mediumDashed",
                "dashDot",
                "mediumDashDot",
                "dashDotDot",
                "mediumDashDotDot",
                "slantDashDot"
            };

        /// <summary>
        /// Gets ST_BorderStyle name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_BorderStyle_NameTable.Length)
            {
                return null;
            }

            return ST_BorderStyle_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_BorderStyle name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_BorderStyle_NameTable.Length; ++i)
            {
                if (String.Compare(ST_BorderStyle_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Vertical placement of text within a run.
    /// (Part4 1.94)
    /// </summary>
    internal sealed class ST_VerticalAlignRun
    {
        private static string[] ST_VerticalAlignRun_NameTable =
            new string[] {
                "",
                "baseline",
                "superscript",
                "subscript"
            };

        /// <summary>
        /// Gets ST_VerticalAlignRun name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_VerticalAlignRun_NameTable.Length)
            {
                return null;
            }

            return ST_VerticalAlignRun_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_VerticalAlignRun name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_VerticalAlignRun_NameTable.Length; ++i)
            {
                if (String.Compare(ST_VerticalAlignRun_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Font scheme.
    /// (Part4 1.107)
    /// </summary>
    internal sealed class ST_FontScheme
    {
        private static string[] ST_FontScheme_NameTable =
            new string[] {
                "",
                "none",
                "major",
                "minor"
            };

        /// <summary>
        /// Gets ST_FontScheme name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_FontScheme_NameTable.Length)
            {
                return null;
            }

            return ST_FontScheme_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_FontScheme name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_FontScheme_NameTable.Length; ++i)
            {
                if (String.Compare(ST_FontScheme_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Pattern type for Fills.
    /// (Part4 1.116)
    /// </summary>
    internal sealed class ST_PatternType
    {
        private static string[] ST_PatternType_NameTable =
            new string[] {
                "",
                "none",
                "solid",
                "mediumGray",
                "darkGray",
                "lightGray",
                "darkHorizontal",
                "darkVertical",
                "darkDown",
                "darkUp",
                "darkGrid",
                "darkTrellis",
                "lightHorizontal",
                "lightVertical",
                "lightDown",
                "lightUp",
                "lightGrid",
                "lightTrellis",
                "gray125",
                "gray0625"
            };

        /// <summary>
        /// Gets ST_PatternType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_PatternType_NameTable.Length)
            {
                return null;
            }

            return ST_PatternType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_PatternType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_PatternType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_PatternType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Gradient type for Cell Gradient Fills.
    /// (Part4 1.121)
    /// </summary>
    internal sealed class ST_GradientType
    {
        private static string[] ST_GradientType_NameTable =
            new string[] {
                "",
                "linear",
                "path"
            };

        /// <summary>
        /// Gets ST_GradientType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_GradientType_NameTable.Length)
            {
                return null;
            }

            return ST_GradientType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_GradientType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_GradientType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_GradientType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Page orientation.
    /// (Part 4 1.134, 1.135)
    /// </summary>
    internal sealed class ST_Orientation
    {
        private static string[] ST_Orientation_NameTable =
            new string[] {
                "landscape",
                "default",
                "portrait"
            };

        /// <summary>
        /// Gets ST_Orientation name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_Orientation_NameTable.Length)
            {
                return null;
            }

            return ST_Orientation_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_Orientation name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_Orientation_NameTable.Length; ++i)
            {
                if (String.Compare(ST_Orientation_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Horizontal alignment type.
    /// (Part 4 1.138)
    /// </summary>
    internal sealed class ST_HorizontalAlignment
    {
        private static string[] ST_HorizontalAlignment_NameTable =
            new string[] {
                "",
                "general",
                "left",
                "center",
                "right",
                "fill",
                "justify",
                "centerContinuous",
                "distributed"
            };

        /// <summary>
        /// Gets ST_HorizontalAlignment name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_HorizontalAlignment_NameTable.Length)
            {
                return null;
            }

            return ST_HorizontalAlignment_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_HorizontalAlignment name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_HorizontalAlignment_NameTable.Length; ++i)
            {
                if (String.Compare(ST_HorizontalAlignment_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Vertical alignment type.
    /// (Part 4 1.139)
    /// </summary>
    internal sealed class ST_VerticalAlignment
    {
        private static string[] ST_VerticalAlignment_NameTable =
            new string[] {
                "",
                "top",
                "center",
                "bottom",
                "justify",
                "distributed"
            };

        /// <summary>
        /// Gets ST_VerticalAlignment name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_VerticalAlignment_NameTable.Length)
            {
                return null;
            }

            return ST_VerticalAlignment_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_VerticalAlignment name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_VerticalAlignment_NameTable.Length; ++i)
            {
                if (String.Compare(ST_VerticalAlignment_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Shape type.
    /// (Part 4 5.4.9)
    /// </summary>
    internal sealed class ST_ShapeType
    {
        private static string[] ST_ShapeType_NameTable =
            new string[] {
                "",
                "line",
                "lineInv",
                "triangle",
                "rtTriangle",
                "rect",
                "diamond",
                "parallelogram",
                "trapezoid",
                "nonIsoscelesTrapezoid",
                "pentagon",
                "hexagon",
                "heptagon",
                "octagon",
                "decagon",
                "dodecagon",
                "star4",
                "star5",
                "star6",
                "star7",
                "star8",
                "star10",
                "star12",
                "star16",
                "star24",
                "star32",
                "roundRect",
                "round1Rect",
                "round2SameRect",
                "round2DiagRect",
                "snipRoundRect",
                "snip1Rect",
                "snip2SameRect",
                "snip2DiagRect",
                "plaque",
                "ellipse",
                "teardrop",
                "homePlate",
                "chevron",
                "pieWedge",
                "pie",
                "blockArc",
                "donut",
                "noSmoking",
                "rightArrow",
                "leftArrow",
                "upArrow",
                "downArrow",
                "stripedRightArrow",
                "notchedRightArrow",
                "bentUpArrow",  
                "leftRightArrow",
                "upDownArrow",
                "leftUpArrow",
                "leftRightUpArrow",
                "quadArrow",
                "leftArrowCallout",
                "rightArrowCallout",
                "upArrowCallout",
                "downArrowCallout",
                "leftRightArrowCallout",
                "upDownArrowCallout",
                "quadArrowCallout",
                "bentArrow",
                "uturnArrow",
                "circularArrow",
                "leftCircularArrow",
                "leftRightCircularArrow",
                "curvedRightArrow",
                "curvedLeftArrow",
                "curvedUpArrow",
                "curvedDownArrow",
                "swooshArrow",
                "cube",
                "can",
                "lightningBolt",
                "heart",
                "sun",
                "moon",
                "smileyFace",
                "irregularSeal1",
                "irregularSeal2",
                "foldedCorner",
                "bevel",
                "frame",
                "halfFrame",
                "corner",
                "diagStripe",
                "chord",
                "arc",
                "leftBracket",
                "rightBracket",
                "leftBrace",
                "rightBrace",
                "bracketPair",
                "bracePair",
                "straightConnector1",
                "bentConnector2",
                "bentConnector3",
                "bentConnector4",
                "bentConnector5",
                "curvedConnector2",
                "curvedConnector3",
                "curvedConnector4",
                "curvedConnector5",
                "callout1",
                "callout2",
                "callout3",
                "accentCallout1", 
                "accentCallout2", 
                "accentCallout3", 
                "borderCallout1", 
                "borderCallout2", 
                "borderCallout3", 
                "accentBorderCallout1",
                "accentBorderCallout2",
                "accentBorderCallout3",
                "wedgeRectCallout",
                "wedgeRoundRectCallout",
                "wedgeEllipseCallout",
                "cloudCallout",
                "cloud",
                "ribbon",
                "ribbon2",
                "ellipseRibbon",
                "ellipseRibbon2",
                "leftRightRibbon",
                "verticalScroll",
                "horizontalScroll",
                "wave",
                "doubleWave",
                "plus",
                "flowChartProcess",
                "flowChartDecision",
                "flowChartInputOutput",
                "flowChartPredefinedProcess",
                "flowChartInternalStorage",
                "flowChartDocument",
                "flowChartMultidocument",
                "flowChartTerminator",
                "flowChartPreparation",
                "flowChartManualInput",
                "flowChartManualOperation",
                "flowChartConnector",
                "flowChartPunchedCard",
                "flowChartPunchedTape",
                "flowChartSummingJunction",
                "flowChartOr",
                "flowChartCollate",
                "flowChartSort",
                "flowChartExtract",
                "flowChartMerge",
                "flowChartOfflineStorage",
                "flowChartOnlineStorage",
                "flowChartMagneticTape",
                "flowChartMagneticDisk",
                "flowChartMagneticDrum",
                "flowChartDisplay",
                "flowChartDelay",
                "flowChartAlternateProcess",
                "flowChartOffpageConnector",
                "actionButtonBlank",
                "actionButtonHome",
                "actionButtonHelp",
                "actionButtonInformation",
                "actionButtonForwardNext",
                "actionButtonBackPrevious",
                "actionButtonEnd",
                "actionButtonBeginning",
                "actionButtonReturn",
                "actionButtonDocument",
                "actionButtonSound",
                "actionButtonMovie",
                "gear6",
                "gear9",
                "funnel",
                "mathPlus",
                "mathMinus",
                "mathMultiply",
                "mathDivide",
                "mathEqual",
                "mathNotEqual",
                "cornerTabs",
                "squareTabs",
                "plaqueTabs",
                "chartX",
                "chartStar",
                "chartPlus"
            };

        /// <summary>
        /// Gets ST_ShapeType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_ShapeType_NameTable.Length)
            {
                return null;
            }

            return ST_ShapeType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_ShapeType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_ShapeType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_ShapeType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Scheme color value.
    /// (Part 4 5.4.10)
    /// </summary>
    internal sealed class ST_SchemeColorVal
    {
        private static _ST_SchemeColorVal_NameTable[] ST_SchemeColorVal_NameTable =
            new _ST_SchemeColorVal_NameTable[] {
                new _ST_SchemeColorVal_NameTable( "", 0),
                new _ST_SchemeColorVal_NameTable( "lt1", INT32_LOWVALUE),
                new _ST_SchemeColorVal_NameTable( "dk1", INT32_HIGHVALUE),
                new _ST_SchemeColorVal_NameTable( "lt2", 15658209),  // 0xEEECE1
                new _ST_SchemeColorVal_NameTable( "dk2", 2050429),   // 0x1F497D
                new _ST_SchemeColorVal_NameTable( "accent1", 5210557),  // 0x4F81BD
                new _ST_SchemeColorVal_NameTable( "accent2", 12603469), // 0xC0504D
                new _ST_SchemeColorVal_NameTable( "accent3", 10206041), // 0x9BBB59
                new _ST_SchemeColorVal_NameTable( "accent4", 8414370),  // 0x8064A2
                new _ST_SchemeColorVal_NameTable( "accent5", 4959430),  // 0x4BACC6
                new _ST_SchemeColorVal_NameTable( "accent6", 16225862), // 0xF79646
                new _ST_SchemeColorVal_NameTable( "hlink", 255),  // 0x0000FF
                new _ST_SchemeColorVal_NameTable( "folHlink", 8388736), // 0x800080
                new _ST_SchemeColorVal_NameTable( "bg1", INT32_LOWVALUE),
                new _ST_SchemeColorVal_NameTable( "tx1", INT32_HIGHVALUE),
                new _ST_SchemeColorVal_NameTable( "bg2", 15658209),  // 0xEEECE1
                new _ST_SchemeColorVal_NameTable( "tx2", 2050429),   // 0x1F497D
                new _ST_SchemeColorVal_NameTable( "phClr", -2) // Placeholder Color
            };

        private struct _ST_SchemeColorVal_NameTable
        {
            public string name;
            public int val;

            public _ST_SchemeColorVal_NameTable(string n, int v)
            {
                name = n;
                val = v;
            }
        }

        private const int INT32_LOWVALUE = unchecked((int)(0x80000000));
        private const int INT32_HIGHVALUE = unchecked((int)(0x7fffffff));

        /// <summary>
        /// Gets ST_SchemeColorVal name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_SchemeColorVal_NameTable.Length)
            {
                return null;
            }

            return ST_SchemeColorVal_NameTable[index].name;
        }

        /// <summary>
        /// Gets index by ST_SchemeColorVal name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_SchemeColorVal_NameTable.Length; ++i)
            {
                if (String.Compare(ST_SchemeColorVal_NameTable[i].name, s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }

        /// <summary>
        /// Gets global color value from enum index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Global color value.</returns>
        public static int GetColorFromIndex(int index)
        {
            if (index < 0 || index >= ST_SchemeColorVal_NameTable.Length)
            {
                return -1;
            }

            if (ST_SchemeColorVal_NameTable[index].val == INT32_HIGHVALUE && IsSysColor1Index(index))
            {
                return 0;
            }
            else if (ST_SchemeColorVal_NameTable[index].val == INT32_LOWVALUE && IsSysColor2Index(index))
            {
                return 0x00ffffff;
            }

            return ST_SchemeColorVal_NameTable[index].val;
        }

        /// <summary>
        /// Gets global color value from enum name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Global color value.</returns>
        public static int GetColorFromName(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_SchemeColorVal_NameTable.Length; ++i)
            {
                if (String.Compare(ST_SchemeColorVal_NameTable[i].name, s) == 0)
                {
                    // for System.Drawing.Color
                    if (ST_SchemeColorVal_NameTable[i].val == INT32_HIGHVALUE && IsSysColor1Index(i))
                    {
                        System.Drawing.Color col = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.WindowText);
                        return col.ToArgb();
                    }
                    else if (ST_SchemeColorVal_NameTable[i].val == INT32_LOWVALUE && IsSysColor2Index(i))
                    {
                        return System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Window).ToArgb();
                    }

                    return ST_SchemeColorVal_NameTable[i].val;
                }
            }

            return -1;
        }

        /// <summary>
        /// Gets global color value from theme number.
        /// </summary>
        /// <param name="themeNo">Index of name table excluding "".</param>
        /// <returns>Global color value.</returns>
        public static int GetColorFromThemeNo(int themeNo)
        {
            if (themeNo < 0 || themeNo + 1 >= ST_SchemeColorVal_NameTable.Length)
            {
                return -1;
            }

            // for System.Drawing.Color
            if (ST_SchemeColorVal_NameTable[themeNo + 1].val == INT32_HIGHVALUE && IsSysColor1Index(themeNo + 1))
            {
                System.Drawing.Color col = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.WindowText);
                return col.ToArgb();
            }
            else if (ST_SchemeColorVal_NameTable[themeNo + 1].val == INT32_LOWVALUE && IsSysColor2Index(themeNo + 1))
            {
                return System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Window).ToArgb();
            }

            return ST_SchemeColorVal_NameTable[themeNo + 1].val;
        }

        /// <summary>
        /// Gets table count.
        /// </summary>
        /// <returns>Table count.</returns>
        public static int GetCount()
        {
            return ST_SchemeColorVal_NameTable.Length;
        }
        
        private static bool IsSysColor1Index(int index)
        {
            switch (index)
            {
                case 2:  // dk1
                case 14: // tx1
                    return true;
                default:
                    break;
            }

            return false;
        }

        private static bool IsSysColor2Index(int index)
        {
            switch (index)
            {
                case 1:  // lt1
                case 13: // bg1
                    return true;
                default:
                    break;
            }

            return false;
        }
    }

    /// <summary>
    /// Compound line type.
    /// (Part 4 5.6.6)
    /// </summary>
    internal sealed class ST_CompoundLine
    {
        private static string[] ST_CompoundLine_NameTable =
            new string[] {
                "",
                "sng",
                "dbl",
                "thickThin",
                "thinThick",
                "tri"
            };

        /// <summary>
        /// Gets ST_CompoundLine name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_CompoundLine_NameTable.Length)
            {
                return null;
            }

            return ST_CompoundLine_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_CompoundLine name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_CompoundLine_NameTable.Length; ++i)
            {
                if (String.Compare(ST_CompoundLine_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            if (String.Compare("none", s) == 0)
            {
                return 0;
            }

            return -1;
        }
    }

    /// <summary>
    /// Text anchoring type.
    /// (Part 4 5.6.14)
    /// </summary>
    internal sealed class ST_TextAnchoringType
    {
        private static string[] ST_TextAnchoringType_NameTable =
            new string[] {
                "",
                "t",
                "ctr",
                "b",
                "just",
                "dist"
            };

        /// <summary>
        /// Gets ST_TextAnchoringType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_TextAnchoringType_NameTable.Length)
            {
                return null;
            }

            return ST_TextAnchoringType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_TextAnchoringType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_TextAnchoringType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_TextAnchoringType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Underline type.
    /// (Part 4 5.6.12)
    /// </summary>
    internal sealed class ST_UnderlineValues
    {
        private static string[] ST_UnderlineValues_NameTable =
            new string[] {
                "",
                "single",
                "double",
                "singleAccounting",
                "doubleAccounting"
            };

        /// <summary>
        /// Gets ST_UnderlineValues name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_UnderlineValues_NameTable.Length)
            {
                return null;
            }

            return ST_UnderlineValues_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_UnderlineValues name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_UnderlineValues_NameTable.Length; ++i)
            {
                if (String.Compare(ST_UnderlineValues_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            if (String.Compare("none", s) == 0)
            {
                return 0;
            }

            return -1;
        }
    }

    /// <summary>
    /// Line end type.
    /// (Part 4 5.6.7)
    /// </summary>
    internal sealed class ST_LineEndTypes
    {
        private static string[] ST_LineEndTypes_NameTable =
            new string[] {
                "",
                "triangle",
                "stealth",
                "diamond",
                "oval",
                "arrow"
            };

        /// <summary>
        /// Gets ST_LineEndTypes name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_LineEndTypes_NameTable.Length)
            {
                return null;
            }

            return ST_LineEndTypes_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_LineEndTypes name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_LineEndTypes_NameTable.Length; ++i)
            {
                if (String.Compare(ST_LineEndTypes_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Line end size.
    /// (Part 4 5.6.8)
    /// </summary>
    internal sealed class ST_LineEndSizes
    {
        private static string[] ST_LineEndSizes_NameTable =
            new string[] {
                "sm",
                "med",
                "lg"
            };

        /// <summary>
        /// Gets ST_LineEndSizes name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_LineEndSizes_NameTable.Length)
            {
                return null;
            }

            return ST_LineEndSizes_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_LineEndSizes name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_LineEndSizes_NameTable.Length; ++i)
            {
                if (String.Compare(ST_LineEndSizes_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Line dash type.
    /// (Part 4 5.6.10)
    /// </summary>
    internal sealed class ST_PresetLineDashValues
    {
        private static string[] ST_PresetLineDashValues_NameTable =
            new string[] {
                "",
                "sysDot",
                "sysDash",
                "dash",
                "dashDot",
                "lgDash",
                "lgDashDot",
                "lgDashDotDot"
            };

        /// <summary>
        /// Gets ST_PresetLineDashValues name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_PresetLineDashValues_NameTable.Length)
            {
                return null;
            }

            return ST_PresetLineDashValues_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_PresetLineDashValues name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_PresetLineDashValues_NameTable.Length; ++i)
            {
                if (String.Compare(ST_PresetLineDashValues_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            if (String.Compare("solid", s) == 0)
            {
                return 0;
            }

            return -1;
        }
    }

    /// <summary>
    /// Horizontal alignment type.
    /// (Part 4 5.6.1.12 and 5.7.1.47)
    /// </summary>
    internal sealed class ST_TextAlignType
    {
        private static string[] ST_TextAlignType_NameTable =
            new string[] {
                "",
                "ctr",
                "dist",
                "just",
                "justLow",
                "l",
                "r",
                "thaiDist"
            };

        /// <summary>
        /// Gets ST_TextAlignType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_TextAlignType_NameTable.Length)
            {
                return null;
            }

            return ST_TextAlignType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_TextAlignType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_TextAlignType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_TextAlignType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Text vertical type.
    /// (Part 4 5.7.1.44)
    /// </summary>
    internal sealed class ST_TextVerticalType
    {
        private static string[] ST_TextVerticalType_NameTable =
            new string[] {
                "",
                "eaVert",
                "horz",
                "mongolianVert",
                "vert",
                "vert270",
                "wordArtVert",
                "wordArtVertRtl"
            };

        /// <summary>
        /// Gets ST_TextVerticalType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_TextVerticalType_NameTable.Length)
            {
                return null;
            }

            return ST_TextVerticalType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_TextVerticalType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_TextVerticalType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_TextVerticalType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Data Validation Type.
    /// (Part 4 3.18.20)
    /// </summary>
    internal sealed class ST_DataValidationType
    {
        private static string[] ST_DataValidationType_NameTable =
            new string[] {
                "none",
                "whole",
                "decimal",
                "list",
                "date",
                "time",
                "textLength",
                "custom"
            };

        /// <summary>
        /// Gets ST_DataValidationType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_DataValidationType_NameTable.Length)
            {
                return null;
            }

            return ST_DataValidationType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_DataValidationType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(string s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_DataValidationType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_DataValidationType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Data Validation Operator.
    /// (Part 4 3.18.21)
    /// </summary>
    internal sealed class ST_DataValidationOperatorType
    {
        private static string[] ST_DataValidationOperatorType_NameTable =
            new string[] {
                "between",
                "notBetween",
                "equal",
                "notEqual",
                "greaterThan",
                "lessThan",
                "greaterThanOrEqual",
                "lessThanOrEqual"
            };

        /// <summary>
        /// Gets ST_DataValidationOperatorType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_DataValidationOperatorType_NameTable.Length)
            {
                return null;
            }

            return ST_DataValidationOperatorType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_DataValidationOperatorType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(String s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_DataValidationOperatorType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_DataValidationOperatorType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Conditional Formatting Operator.
    /// (Part 4 3.18.21)
    /// </summary>
    internal sealed class ST_ConditionalFormattingOperatorType
    {
        private static string[] ST_ConditionalFormattingOperatorType_NameTable =
            new string[] {
                "",
                "beginsWith",
                "between",
                "containsText",
                "endsWith",
                "equal",
                "greaterThan",
                "greaterThanOrEqual",
                "lessThan",
                "lessThanOrEqual",
                "notBetween",
                "notContains",
                "notEqual"
            };

        /// <summary>
        /// Gets ST_ConditionalFormattingOperatorType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_ConditionalFormattingOperatorType_NameTable.Length)
            {
                return null;
            }

            return ST_ConditionalFormattingOperatorType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_ConditionalFormattingOperatorType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(String s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_ConditionalFormattingOperatorType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_ConditionalFormattingOperatorType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }

    /// <summary>
    /// Conditional Formatting Type.
    /// (Part 4 3.18.13)
    /// </summary>
    internal sealed class ST_CfType
    {
        private static string[] ST_CfType_NameTable =
            new string[] {
                "",
                "cellIs",
                "expression",
                "aboveAverage",
                "beginsWith",
                "colorScale",
                "compareColumns",
                "containsBlanks",
                "containsErrors",
                "containsText",
                "dataBar",
                "duplicateValues",
                "endsWith",
                "iconSet",
                "notContainsBlanks",
                "notContainsErrors",
                "notContainsText",
                "timePeriod",
                "top10",
                "uniqueValues"
            };

        /// <summary>
        /// Gets ST_CfType name table by index.
        /// </summary>
        /// <param name="index">Index of name table.</param>
        /// <returns>Property value in string.</returns>
        public static string GetName(int index)
        {
            if (index < 0 || index >= ST_CfType_NameTable.Length)
            {
                return null;
            }

            return ST_CfType_NameTable[index];
        }

        /// <summary>
        /// Gets index by ST_CfType name.
        /// </summary>
        /// <param name="s">Property value in string.</param>
        /// <returns>Index or -1.</returns>
        public static int GetIndex(String s)
        {
            if (s == null)
            {
                return -1;
            }

            for (int i = 0; i < ST_CfType_NameTable.Length; ++i)
            {
                if (String.Compare(ST_CfType_NameTable[i], s) == 0)
                {
                    return i;
                }
            }

            return -1;
        }
    }
}

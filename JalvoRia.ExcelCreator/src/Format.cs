/*
 * Turns cell values into display text for spreadsheet number formats, and turns header and footer
 * strings into styled text runs. FormatString is the entry point for cell values. It hands most
 * built-in format numbers to BuiltinFormatString, which uses .NET numeric and date formatting.
 * Otherwise it splits the custom format into ';' sections, picks one by condition or by the sign
 * of the value, and tokenizes it into wkString with start offsets in dp. It then renders integer
 * and date tokens right to left and decimal, exponent and denominator tokens left to right. A
 * leading '\x01' on the input marks a numeric value, results start with '\x01' or '\x02', and
 * '\x04' marks a fill character. SetDBNum and SetDBNum3 rewrite digits as kanji or full-width
 * forms, and FormatHeaderFooterString parses the &-codes of one header or footer section into
 * TextInfo runs.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Globalization;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// Everything here is static, so FormatString, its recursive call for fraction numerators and
    /// the header parser share the lookup tables below and nothing else.
    /// </summary>
    internal class Format
    {
        const byte TYPE_NUM = 1;
        const byte TYPE_STR = 2;

        const byte TYPE_SPC = 3;
        const byte TYPE_REP = 4;
        const byte TYPE_COLOR = 5;

        const byte TYPE_FONTSTYLE = 6;
        /// <summary>
        /// The style values 1, 2, 4, 8 and 16 are the same bits that FormatHeaderFooterString
        /// toggles in m_style for &amp;B, &amp;I, &amp;S, &amp;X and &amp;Y.
        /// </summary>
        const byte TYPE_XSNORMAL = 0;
        const byte TYPE_XSBOLD = 1;
        const byte TYPE_XSITALIC = 2;
        const byte TYPE_XSSTRIKE = 4;
        const byte TYPE_XSUP = 8;
        const byte TYPE_XSDOWN = 16;
        const byte TYPE_FONTULINE = 7;
        /// <summary>
        /// The underline values 1 and 2 match what &amp;U and &amp;E store in m_uline in
        /// FormatHeaderFooterString.
        /// </summary>
        const byte TYPE_FUNONE = 0;
        const byte TYPE_FUNORMAL = 1;
        const byte TYPE_FUDOUBLE = 2;
        const byte TYPE_FONTNAME = 8;
        const byte TYPE_FONTPOINT = 9;
        const byte TYPE_CR = 13;
        const byte TYPE_LF = 10;
        const byte TYPE_PAL = 11; // 改ページ
        const byte TYPE_GENERAL = 15;
        /// <summary>
        /// Size of the wkString and work_format_hanji buffers; the backward rendering pass starts
        /// writing at index 32767, the last slot, and moves left from there.
        /// </summary>
        const int _MAX_STRING = 32768;
        /// <summary>
        /// Highest built-in format number; BuiltinNumFmt has MaxBuiltinFmt + 1 rows so numbers 0 to
        /// 58 index it directly, and FormatString only forwards numbers 1 to 58.
        /// </summary>
        internal const int MaxBuiltinFmt = 58;
        internal const int UserDefineFmtNo = 176;

        /// <summary>
        /// Place-value characters indexed by digit position counted from the units place at 0;
        /// positions 4, 8 and 12 hold the group units that SetDBNum treats specially through i % 4
        /// == 0. ssPlace2 has the same layout with the characters used for DBNum2.
        /// </summary>
        static string[] ssPlace1 = new string[]{
            "", "十", "百", "千", "万", "十", "百", "千", "億", "十", "百", "千", "兆", "十", "百", "千"};
        static string[] ssPlace2 = new string[]{
            "", "拾", "百", "阡", "萬", "拾", "百", "阡", "億", "拾", "百", "阡", "兆", "拾", "百", "阡"};
        /// <summary>
        /// Digit characters for DBNum1, indexed by digit value; SetDBNum and SetDBNum3 only index
        /// them with a single decimal digit, so the entry at index 10 is not reached from this
        /// code.
        /// </summary>
        static string[] ssNum1 ={
            "\x3007","一", "二", "三", "四", "五", "六", "七", "八", "九","十"
        };
        static string[] ssNum2 ={
            "\x3007","壱", "弐", "参", "四", "伍", "六", "七", "八", "九","拾"
        };
        /// <summary>
        /// Full-width digits, used by SetDBNum3 for mode 0 and by SetDBNum as the digit set when
        /// dbNum is neither 1 nor 2.
        /// </summary>
        static string[] ssNum3 ={
            "０", "１", "２", "３", "４", "５", "６", "７", "８", "９"
        };
        /// <summary>
        /// Maps bracketed color names in a format to palette indexes: the eight named colors take 8
        /// to 15 and [Color1] to [Color56] take 8 to 63 in order, so [Color1] and [Black] share
        /// index 8. GetFormatColor searches it by case-sensitive substring, the '[' case in
        /// FormatString by case-insensitive exact match; both stop at the first hit.
        /// </summary>
        static ColorTable[] colorTable ={ 
            new ColorTable("[Black]",8),
            new ColorTable("[White]",9),
            new ColorTable("[Red]",10),
            new ColorTable("[Green]",11),
            new ColorTable("[Blue]",12),
            new ColorTable("[Yellow]",13),
            new ColorTable("[Magenta]",14),
            new ColorTable("[Cyan]",15),

            new ColorTable("[Color1]",8),
            new ColorTable("[Color2]",9),
            new ColorTable("[Color3]",10),
            new ColorTable("[Color4]",11),
            new ColorTable("[Color5]",12),
            new ColorTable("[Color6]",13),
            new ColorTable("[Color7]",14),
            new ColorTable("[Color8]",15),
            
            new ColorTable("[Color9]",16),
            new ColorTable("[Color10]",17),
            new ColorTable("[Color11]",18),
            new ColorTable("[Color12]",19),
            new ColorTable("[Color13]",20),
            new ColorTable("[Color14]",21),
            new ColorTable("[Color15]",22),
            new ColorTable("[Color16]",23),
            new ColorTable("[Color17]",24),
            new ColorTable("[Color18]",25),
            new ColorTable("[Color19]",26),
            new ColorTable("[Color20]",27),
            new ColorTable("[Color21]",28),
            new ColorTable("[Color22]",29),
            new ColorTable("[Color23]",30),
            new ColorTable("[Color24]",31),
            new ColorTable("[Color25]",32),
            new ColorTable("[Color26]",33),
            new ColorTable("[Color27]",34),
            new ColorTable("[Color28]",35),
            new ColorTable("[Color29]",36),
            new ColorTable("[Color30]",37),
            new ColorTable("[Color31]",38),
            new ColorTable("[Color32]",39),
            new ColorTable("[Color33]",40),
            new ColorTable("[Color34]",41),
            new ColorTable("[Color35]",42),
            new ColorTable("[Color36]",43),
            new ColorTable("[Color37]",44),
            new ColorTable("[Color38]",45),
            new ColorTable("[Color39]",46),
            new ColorTable("[Color40]",47),
            new ColorTable("[Color41]",48),
            new ColorTable("[Color42]",49),
            new ColorTable("[Color43]",50),
            new ColorTable("[Color44]",51),
            new ColorTable("[Color45]",52),
            new ColorTable("[Color46]",53),
            new ColorTable("[Color47]",54),
            new ColorTable("[Color48]",55),
            new ColorTable("[Color49]",56),
            new ColorTable("[Color50]",57),
            new ColorTable("[Color51]",MaxBuiltinFmt),
            new ColorTable("[Color52]",59),
            new ColorTable("[Color53]",60),
            new ColorTable("[Color54]",61),
            new ColorTable("[Color55]",62),
            new ColorTable("[Color56]",63)
         };
        /// <summary>
        /// Indexed by built-in format number. Column 0 picks how BuiltinFormatString renders: "0"
        /// passes column 1 to double.ToString as a .NET custom numeric format, "1" to
        /// DateTime.ToString with en-US, and "2" to DateTime.ToString with ja-JP and the Japanese
        /// calendar. An empty pattern gives the general numeric format.
        /// </summary>
        internal static string[,] BuiltinNumFmt = new string[Format.MaxBuiltinFmt + 1, 2]{
            {"0",""},
            {"0","0"},
            {"0","0.00"},
            {"0","#,##0"},
            {"0","#,##0.00"},
            {"0","\"\\\"#,##0;\"\\\"\\-#,##0"},
            {"0","\"\\\"#,##0;[Red]\"\\\"\\-#,##0"},
            {"0","\"\\\"#,##0.00;\"\\\"\\-#,##0.00"},
            {"0","\"\\\"#,##0.00;[Red]\"\\\"\\-#,##0.00"},
            {"0","0%"},
            {"0","0.00%"},
            {"0","0.00E+00"},
            {"0","# ?/?"},
            {"0","# ??/??"},
            {"1","yyyy/M/d"},
            {"1","d-MMM-yy"},
            {"1","d-MMM"},
            {"1","MMM-yy"},
            {"1","h:mm tt"},
            {"1","h:mm:ss tt"},
            {"1","H:mm"},
            {"1","H:mm:ss"},
            {"1","yyyy/M/d H:mm"},
            {"0","\\$#,##0 ;\\(\\$#,##0\\)"},
            {"0","\\$#,##0 ;[Red]\\(\\$#,##0\\)"},
            {"0","\\$#,##0.00 ;\\(\\$#,##0.00\\)"},
            {"0","\\$#,##0.00 ;[Red]\\(\\$#,##0.00\\)"},
            {"0",""},
            {"0",""},
            {"0",""},
            {"1","M/d/yy"},
            {"1","yyyy\"年\"M\"月\"d\"日\""},
            {"1","H\"時\"mm\"分\""},
            {"1","H\"時\"mm\"分\"ss\"秒\""},
            {"0",""},
            {"0",""},
            {"0",""},
            {"0","#,##0;-#,##0"},
            {"0","#,##0;[Red]-#,##0"},
            {"0","#,##0.00;-#,##0.00"},
            {"0","#,##0.00;[Red]-#,##0.00"},
            {"0"," * #,##0 ; * -#,##0 ; * \"-\" "},
            {"0"," \"\\\"* #,##0 ; \"\\\"* \\-#,##0 ; \"\\\"* \"-\" "},
            {"0"," * #,##0.00 ; * \\-#,##0.00 ; * \"-\"   "},
            {"0"," \"\\\"* #,##0.00 ; \"\\\"* \\-#,##0.00 ; \"\\\"* \"-\"   "},
            {"1","mm:ss"},
            {"1","H:mm:ss"},
            {"1","mm:ss.f"},
            {"1","##0.0E+0"},
            {"0",""},
            // Asian Language
            {"0", ""},
            {"0", ""},
            {"0", ""},
            {"0", ""},
            {"0", ""},
            {"1", "yyyy\"年\"M\"月\""},
            {"1", "M\"月\"d\"日\""},
            {"2", "y.M.d"},
            {"2", "ggy\"年\"M\"月\"d\"日\""}    
        };

        /// <summary>
        /// Returns the palette index of the first colorTable entry, in table order, whose name
        /// occurs anywhere in the format, or 0 if none does. Being a case-sensitive substring test,
        /// "[red]" is not found here although FormatString's '[' case accepts it. Example:
        /// "0;[Red]-0" yields 10.
        /// </summary>
        public static int GetFormatColor(string format)
        {
            int color = 0;
            for (int i = 0; i < colorTable.Length; i++)
            {
                if (format.Contains(colorTable[i].colorName))
                {
                    color = (int)colorTable[i].color;
                    break;
                }
            }
            return color;
        }

        /// <summary>
        /// Renders sourceString, whose numeric value is dblValue, with the custom format
        /// sourceFormat; the first character of sourceString tells numbers ('\x01') from text, and
        /// it may be that marker alone. color receives a palette index when the chosen section
        /// names a color. doubleMode keeps 15 significant digits instead of 12. It calls itself
        /// with formatNo -1 to render fraction numerators.
        /// </summary>
        public static string FormatString(string sourceString, double dblValue, string sourceFormat, int formatNo, ref int color, ref Boolean isDateTime, bool doubleMode)
        {
            if (string.IsNullOrEmpty(sourceString))
            {
                return "";
            }

            // Built-in numbers 1 to 58 except 12, 13 and 48 may be rendered by
            // BuiltinFormatString; the rest fall through and are parsed from sourceFormat.
            if (formatNo > 0 && formatNo <= MaxBuiltinFmt && formatNo != 12 && formatNo != 13 && formatNo != 48)
            {
                // Under any number except 47 a non-zero value strictly between -1 and 1 is not
                // forwarded, so 0.25 with format 2 is rendered by the code below while 1.25 and 0
                // go to BuiltinFormatString.
                if (formatNo == 47 || formatNo != 47 && (dblValue >= 1 || dblValue == 0 || dblValue <= -1))
                {
                    return BuiltinFormatString(sourceString, dblValue, formatNo, ref color, ref isDateTime, doubleMode);
                }
            }

            // Filled by SetDate only when the chosen section holds date or time codes; the
            // tokenizer counts fraction-of-second digits into it and the rendering switch reads
            // its internal fields.
            FormatDateTime dateTime = new FormatDateTime();
            // Keeps the value as passed in, before the thousands scaling, percent multiplication,
            // rounding and sign flip applied to dblValue below; the zero, range and elapsed-time
            // tests use this copy for that reason.
            double saveDblValue = dblValue;
            int i, index, j, gcd;
            string source, strWork, strString;
            bool isColor = false;
            bool isDot = false;
            bool isError = false;
            bool isFraction = false;
            bool isSpace = false;
            int sourceStringLength = sourceString.Length;

            // Two exact format strings with [$-F800] and [$-F400] tags are swapped for plain
            // equivalents; any other spelling goes through unchanged.
            if (String.Compare(sourceFormat, "[$-F800]dddd\\,\\ mmmm\\ dd\\,\\ yyyy") == 0)
            {
                sourceFormat = "yyyy\"年\"m\"月\"d\"日\";@";
            }
            if (String.Compare(sourceFormat, "[$-F400]h:mm:ss\\ AM/PM") == 0)
            {
                sourceFormat = "h:mm:ss;@";
            }

            char chValue, chNext, chNext2;
            // Numeral style of the output: 0 plain digits, 1 for DBNum1, 2 for DBNum2, 3 for any
            // other DBNum tag. It is only set for numeric input, so text always renders in mode 0.
            int sourceMode = 0;
            if (sourceString[0] == '\x01' && sourceFormat.IndexOf("DBNum") >= 0)
            {
                sourceMode = 3;
                if (sourceFormat.Contains("DBNum1"))
                {
                    sourceMode = 1;
                }
                else if (sourceFormat.Contains("DBNum2"))
                {
                    sourceMode = 2;
                }
            }

            StringBuilder format;
            List<string> fmtList = new List<string>();
            if (sourceMode == 0)
            {
                format = new StringBuilder(sourceFormat);
            }
            else
            {
                // The tags are taken to lead the format: 8 characters are dropped for the
                // bracketed DBNum tag alone, 16 when [$-FFFF] comes first, and 15 for any other
                // [$- tag. After [$-FFFF] is cut the mode returns to plain digits.
                if (sourceFormat.Contains("[$-FFFF]"))
                {
                    format = new StringBuilder(sourceFormat.Substring(16));
                    sourceMode = 0;
                }
                else if (sourceFormat.Contains("[$-"))
                {
                    format = new StringBuilder(sourceFormat.Substring(15));
                }
                else
                {
                    format = new StringBuilder(sourceFormat.Substring(8));
                }
            }

            // One flag per section, indexed by section number, set for numeric input when the
            // section held General; such sections skip the half-unit rounding and use SetDBNum
            // rather than SetDBNum3 in DBNum modes.
            bool[] brnFlag = { false, false, false, false };
            int col_start = -1;
            bool patternCol = false;
            bool numberMod = false;
            // In this first pass it holds the 1-based number of the last section with an unquoted
            // '@' (0 for none); the tokenizer later reuses it as a 0/1 flag for the chosen section
            // alone.
            int beforeSpecial = 0;

            // Sections are split on ';' outside double quotes; fmtList starts with the whole
            // format, so a format without ';' gives one section. Example: "0;-0;\"zero\"" gives
            // three sections, while in 0;";" the quoted ';' is skipped and two sections result.
            fmtList.Add(format.ToString());
            source = format.ToString();
            int pos = 0;
            for (i = 0; i < source.Length; i++)
            {
                if (source[i] == '"')
                {
                    numberMod = !numberMod;
                }
                // numberMod is already flipped when the quote itself is checked, so only
                // characters between quote pairs are ignored by the '@' and ';' tests.
                if (!numberMod)
                {
                    if (source[i] == '@')
                    {
                        beforeSpecial = fmtList.Count;
                    }
                    if (source[i] == ';')
                    {
                        fmtList[fmtList.Count - 1] = source.Substring(pos, i - pos);
                        fmtList.Add(source.Substring(i + 1));
                        pos = i + 1;
                    }
                }

            }
            // General is rewritten per section before tokenizing: a number with a fractional part
            // gets the '\x0f' placeholder, which the rendering switch replaces with the whole
            // number text, and isDot then prevents the final "-0" collapse; a whole number gets
            // "0"; text in plain mode gets "@". Example: 2.5 takes the placeholder, 3 takes "0".
            for (i = 0; i < fmtList.Count; i++)
            {
                strWork = fmtList[i];
                if (strWork.Contains("General"))
                {
                    if (sourceString[0] == '\x01')
                    {
                        brnFlag[i] = true;
                        if (dblValue - Math.Floor(dblValue) != 0.0)
                        {
                            fmtList[i] = strWork.Replace("General", new string('\x0f', 1));
                            isDot = true;
                        }
                        else
                        {
                            fmtList[i] = strWork.Replace("General", "0");
                        }
                    }
                    else if (sourceMode == 0)
                    {
                        fmtList[i] = strWork.Replace("General", "@");
                    }
                }
            }

            int usedFmt = -1;    // マルチセクション対応

            // Conditional sections are only looked for when the first section starts with '[' and
            // the value is numeric. The loop stops at the first section whose condition holds; a
            // section without a condition is passed over, and when nothing matches i equals
            // fmtList.Count and the last section is used. Example: "[<=100]0;[>100]0.0" renders
            // 150 with the second section.
            if (format.Length != 0 && fmtList[0].Length != 0 && fmtList[0][0] == '[' && sourceString[0] == '\x01')
            {
                for (i = 0; i < fmtList.Count; i++)
                {
                    // Two-character operators are tested before their one-character prefixes,
                    // since "[<" also matches inside "[<=" and would then compare with < instead
                    // of <=.
                    col_start = fmtList[i].IndexOf("[<=");
                    if (col_start >= 0)
                    {
                        patternCol = true;
                        // GetDoubleString keeps only digits, '.' and '-' up to the closing
                        // bracket, so "[<=-5.5]0" compares against -5.5.
                        source = GetDoubleString(fmtList[i].Substring(col_start + 3));
                        if (dblValue <= double.Parse(source, CultureInfo.InvariantCulture))
                        {
                            break;
                        }
                        continue;
                    }

                    col_start = fmtList[i].IndexOf("[>=");
                    if (col_start >= 0)
                    {
                        patternCol = true;
                        source = GetDoubleString(fmtList[i].Substring(col_start + 3));
                        if (dblValue >= double.Parse(source, CultureInfo.InvariantCulture))
                        {
                            break;
                        }
                        continue;
                    }

                    col_start = fmtList[i].IndexOf("[<");
                    if (col_start >= 0)
                    {
                        patternCol = true;
                        source = GetDoubleString(fmtList[i].Substring(col_start + 2));
                        if (dblValue < double.Parse(source, CultureInfo.InvariantCulture))
                        {
                            break;
                        }
                        continue;
                    }

                    col_start = fmtList[i].IndexOf("[>");
                    if (col_start >= 0)
                    {
                        patternCol = true;
                        source = GetDoubleString(fmtList[i].Substring(col_start + 2));
                        if (dblValue > double.Parse(source, CultureInfo.InvariantCulture))
                        {
                            break;
                        }
                        continue;
                    }

                    col_start = fmtList[i].IndexOf("[=");
                    if (col_start >= 0)
                    {
                        patternCol = true;
                        source = GetDoubleString(fmtList[i].Substring(col_start + 2));
                        if (dblValue == double.Parse(source, CultureInfo.InvariantCulture))
                        {
                            break;
                        }
                    }
                }
                if (patternCol)
                {
                    usedFmt = (i < fmtList.Count) ? i : fmtList.Count - 1;
                }
            }

            // Without a matching condition, numbers choose by sign: negatives take section 1 and
            // zero section 2 when those exist, otherwise section 0. A lone marker whose value is 0
            // (sourceString of length 1) counts as text here.
            if (usedFmt == -1)
            {
                usedFmt = 0;
                if (sourceString[0] == '\x01' && (sourceStringLength > 1 || saveDblValue != 0))
                {
                    if (dblValue < 0)
                    {
                        usedFmt = fmtList.Count <= 1 ? 0 : 1;
                    }
                    if (dblValue == 0)
                    {
                        usedFmt = fmtList.Count <= 2 ? 0 : 2;
                    }
                }
                else
                {
                    // Text uses the section holding '@' when one was found, otherwise section 3;
                    // with three sections or fewer the list is padded with "" and section 3
                    // becomes "@", so text prints as given. Example: text with "0;-0" makes
                    // fmtList "0", "-0", "", "@" and renders section 3.
                    usedFmt = beforeSpecial != 0 ? beforeSpecial - 1 : 3;

                    if (fmtList.Count <= 3)
                    {
                        int n;
                        for (n = fmtList.Count; n <= 3; n++)
                        {
                            fmtList.Add("");
                        }
                        fmtList[3] = "@";
                    }
                }
            }

            // Token indexes found by the tokenizer: den_index is the '.' token, num_index the '/'
            // token and exponent_pos the 'E' token, -1 when absent. digit and num_digit count
            // integer and decimal placeholders and den_digit the exponent digits; the fraction
            // branch reuses den_index and digit for the numerator.
            int digit = 0, den_digit = 0, num_digit = 0;
            int den_index = -1;
            int num_index = -1;
            int exponent_pos = -1;
            // Kind of the chosen section: 0 undecided, -1 numeric once a '0', '?' or '#' is seen,
            // 1 date or time once a date letter or an elapsed-time bracket is seen. After -1, date
            // letters are no longer treated as codes and 'E' starts an exponent token instead.
            int multi3Flag = 0;
            bool ratioFlag = false;
            bool isMulti = false;
            bool isSpecial = false;
            bool isDateTimePart = false;
            // The chosen section is copied here as tokens, each followed by '\0'; dp holds each
            // token's start offset, so token t has length dp[t+1] - dp[t] - 1. Quoted text and
            // brackets stay in one token with their delimiters, runs of one date letter merge, and
            // '\\', '*' or '_' merges with the next character.
            char[] wkString = new char[_MAX_STRING];
            List<int> dp = new List<int>();
            dp.Add(0);
            beforeSpecial = 0;
            strWork = fmtList[usedFmt];
            int allStrLen = 0;
            int allBrkStrLen = 0;
            // Example: "#,##0.00" becomes eight one-character tokens with den_index 5 and
            // ratioFlag set; "yyyy/m/d" becomes "yyyy", "/", "m", "/", "d".
            for (j = 0; j < strWork.Length; j++)
            {
                wkString[allStrLen] = strWork[j];
                allStrLen++;
                // While allBrkStrLen is non-zero the characters stay in the current token and only
                // the look-ahead branch below runs, so quoted or bracketed letters never act as
                // format codes.
                if (strWork[j] == '"') allBrkStrLen = allBrkStrLen != 0 ? 0 : 1;
                if (strWork[j] == '[') allBrkStrLen++;
                if (strWork[j] == ']')
                {
                    // The closing bracket is counted down except when it is the second-to-last
                    // character of the section and is followed by '"'.
                    if (j + 2 < strWork.Length || j + 1 >= strWork.Length || strWork[j + 1] != '"')
                    {
                        allBrkStrLen--;
                    }
                    // A bracket that ends the section closes the last token here; if an
                    // elapsed-time bracket such as "[h]" was seen, the section becomes date and
                    // time.
                    if (allBrkStrLen == 0 && j + 1 == strWork.Length)
                    {
                        if (isSpecial)
                        {
                            multi3Flag = 1;
                        }
                        wkString[allStrLen] = '\0';
                        allStrLen++;
                        dp.Add(allStrLen);
                        break;
                    }
                }
                // Look-ahead while inside brackets or quotes: an 'H', "MM", "M]", "SS" or "S]"
                // marks an elapsed-time section, and an 'H' also makes a later 'm' mean minutes.
                if (allBrkStrLen != 0 && j + 1 < strWork.Length)
                {
                    chNext = strWork[j + 1];
                    if (char.IsLetter(strWork[j + 1]))
                    {
                        chNext = char.ToUpper(strWork[j + 1]);
                    }
                    if (chNext == 'H')
                    {
                        isDateTimePart = true;
                        isSpecial = true;
                    }
                    if ((chNext == 'M' || chNext == 'S') && j + 2 < strWork.Length)
                    {
                        chNext2 = strWork[j + 2];
                        if (char.IsLetter(strWork[j + 2]))
                        {
                            chNext2 = char.ToUpper(strWork[j + 2]);
                        }
                        if (chNext == 'M' && chNext2 == 'M' || chNext == 'M' && chNext2 == ']' || chNext == 'S' && chNext2 == 'S' || chNext == 'S' && chNext2 == ']')
                        {
                            isSpecial = true;
                        }
                    }
                }
                else
                {
                    chValue = strWork[j];
                    if (char.IsLetter(strWork[j]))
                    {
                        chValue = char.ToUpper(strWork[j]);
                    }
                    // A '@' marks that the chosen section shows text; the prefix chosen at the end
                    // of the method depends on it.
                    if (chValue == '@')
                    {
                        beforeSpecial = 1;
                    }
                    // Any unquoted ',' turns on digit grouping; trailing commas also scale the
                    // value by 1000 each in the numeric branch further down.
                    if (chValue == ',')
                    {
                        ratioFlag = true;
                    }
                    if (chValue == '%')
                    {
                        isMulti = true;
                    }
                    if (chValue == '.')
                    {
                        den_index = dp.Count - 1;
                    }
                    if (chValue == '/')
                    {
                        num_index = dp.Count - 1;
                    }
                    if (chValue == 'E')
                    {
                        exponent_pos = dp.Count - 1;
                    }
                    if (chValue == '0' || chValue == '?' || chValue == '#')
                    {
                        multi3Flag = multi3Flag == 0 ? -1 : multi3Flag;
                    }

                    // A digit 1 to 9 starts a fixed denominator or literal number, and the
                    // following digits are pulled into the same token: "/16" yields the tokens "/"
                    // and "16". The j-- leaves j on the last digit for the loop increment.
                    if (chValue >= '1' && chValue <= '9')
                    {
                        for (j = j + 1; j < strWork.Length; j++)
                        {
                            if (strWork[j] < '0' || strWork[j] > '9')
                                break;
                            wkString[allStrLen] = strWork[j];
                            allStrLen++;
                        }
                        j--;
                    }
                    // AM/PM and A/P are copied whole into one token and isColor is set, which
                    // switches 'h' to a 12-hour clock. Runs such as "AA", "AAA" and "AAAA" merge
                    // through continue and later select weekday names.
                    if (chValue == 'A' && j + 1 < strWork.Length)
                    {
                        chNext = strWork[j + 1];
                        if (char.IsLetter(strWork[j + 1]))
                        {
                            chNext = char.ToUpper(strWork[j + 1]);
                        }
                        if (chNext == 'M' && j + 4 < strWork.Length)
                        {
                            if (strWork[j + 2] == '/' && char.ToUpper(strWork[j + 3]) == 'P' && char.ToUpper(strWork[j + 4]) == 'M')
                            {
                                wkString[allStrLen++] = strWork[j += 1];
                                wkString[allStrLen++] = strWork[j += 1];
                                wkString[allStrLen++] = strWork[j += 1];
                                wkString[allStrLen++] = strWork[j += 1];
                                isColor = true;
                            }

                        }
                        else if (chNext == '/' && j + 2 < strWork.Length)
                        {
                            chNext2 = strWork[j + 2];
                            if (char.IsLetter(strWork[j + 2]))
                            {
                                chNext2 = char.ToUpper(strWork[j + 2]);
                            }

                            if (chNext2 == 'P')
                            {
                                wkString[allStrLen++] = strWork[j += 1];
                                wkString[allStrLen++] = strWork[j += 1];
                                isColor = true;
                            }
                        }
                        if (chValue == chNext)
                        {
                            continue;
                        }
                    }
                    if (multi3Flag >= 0)
                    {
                        if (chValue == 'H')
                        {
                            isDateTimePart = true;
                        }
                        // An 'm' means minutes when an 'h' came before it in the section or when
                        // an 's' follows before any 'y', 'd' or 'h'; otherwise it stays a month.
                        // Minutes are rewritten as a run of 'N', so "h:mm" tokenizes as "h", ":",
                        // "NN" and "mm:ss" as "NN", ":", "ss".
                        if (chValue == 'M')
                        {
                            gcd = 0;

                            strString = strWork.Substring(j + 1);
                            for (gcd = 0; gcd < strString.Length; gcd++)
                            {
                                chNext = strString[gcd];
                                if (char.IsLetter(strString[gcd]))
                                {
                                    chNext = char.ToUpper(strString[gcd]);
                                }
                                if (chNext == 'Y' || chNext == 'D' || chNext == 'H')
                                    break;
                                if (chNext == 'S')
                                {
                                    isDateTimePart = true;
                                    break;
                                }
                            }
                            if (isDateTimePart)
                            {
                                chValue = 'N';
                                // allStrLen-- removes the 'm' copied at the top of the loop, so
                                // the whole run is written again as 'N'.
                                allStrLen--;
                                for (; j < strWork.Length; j++)
                                {
                                    chNext = strWork[j];
                                    if (char.IsLetter(strWork[j]))
                                    {
                                        chNext = char.ToUpper(strWork[j]);
                                    }
                                    if (chNext != 'M')
                                        break;
                                    wkString[allStrLen] = chValue;
                                    allStrLen++;
                                }
                                isDateTimePart = false;
                                j--;
                            }
                        }

                        // Any date or time letter fixes the section as date and time, and equal
                        // letters in a row stay in one token so its length later picks the field
                        // form, for example "yyyy" against "yy".
                        if (chValue == 'G' || chValue == 'E' || chValue == 'N' || chValue == 'Y' || chValue == 'M' || chValue == 'D' || chValue == 'H' || chValue == 'S')
                        {
                            multi3Flag = 1;
                            if (j + 1 < strWork.Length)
                            {
                                chNext = strWork[j + 1];
                                if (char.IsLetter(strWork[j + 1]))
                                {
                                    chNext = char.ToUpper(strWork[j + 1]);
                                }
                                if (chValue == chNext)
                                {
                                    continue;
                                }
                            }
                        }
                        // Zeros after date codes, as in "ss.000", count the fraction-of-second
                        // digits into dateTime and merge into one token.
                        if (chValue == '0' && multi3Flag >= 1)
                        {
                            dateTime.DigitDisplayMilliSecond++;
                            if (j + 1 < strWork.Length)
                            {
                                chNext = strWork[j + 1];
                                if (chValue == chNext)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    else if (chValue == 'E')
                    {
                        continue;
                    }
                    // Every character except '\\', '*' and '_' closes its token here; those three
                    // stay open so the next character joins them as their argument.
                    if (strWork[j] != '\\' && strWork[j] != '*' && strWork[j] != '_')
                    {
                        wkString[allStrLen++] = '\0';
                        dp.Add(allStrLen);
                    }

                }
            }
            // A sentinel end offset: with n tokens dp has n + 2 entries, so dp.Count - 3 is the
            // last token and dp.Count == 2 means an empty section.
            dp.Add(strWork.Length);

            int frac = 0;
            int multi = 0, multi2 = 0;
            int num = 0;
            double den_valuedec;
            double den_valueint;
            // Fraction format: the placeholders right before '/' are the numerator, den_index
            // moves to the first of them and digit counts the integer placeholders further left.
            // After '/', a literal number sets a fixed denominator in multi2 with frac as its
            // length; otherwise frac counts the denominator placeholders.
            if (multi3Flag != 1 && num_index != -1)
            {
                for (i = num_index - 1; i >= 0; i--)
                {
                    if (wkString[dp[i]] != '0' && wkString[dp[i]] != '#' && wkString[dp[i]] != '?')
                    {
                        break;
                    }
                }
                den_index = i + 1;
                for (; i >= 0; i--)
                {
                    if (wkString[dp[i]] == '0' || wkString[dp[i]] == '#' || wkString[dp[i]] == '?')
                    {
                        digit++;
                    }
                }
                for (i = num_index + 1; i < dp.Count - 1; i++)
                {
                    if (wkString[dp[i]] >= '1' && wkString[dp[i]] <= '9')
                    {
                        strString = new string(wkString, dp[i], dp[i + 1] - dp[i]);
                        multi2 = int.Parse(strString);
                        frac = dp[i + 1] - dp[i];
                        break;
                    }
                    if (wkString[dp[i]] != '0' && wkString[dp[i]] != '#' && wkString[dp[i]] != '?')
                    {
                        break;
                    }
                    frac++;
                }
                // Only the absolute fractional part is approximated; the integer part is rendered
                // by the backward pass.
                den_valuedec = 0;
                if (dblValue >= 0)
                {
                    den_valuedec = dblValue - Math.Floor(dblValue);
                }
                else
                {
                    den_valuedec = -(dblValue - Math.Ceiling(dblValue));
                }
                // Fixed denominator: the numerator is rounded to nearest, so a fractional part of
                // 0.3 with "/16" gives (int)(16 * 0.3 + 0.5) = 5, that is 5/16.
                if (multi2 != 0)
                {
                    num = (int)(multi2 * den_valuedec + 0.5);
                }
                else if (frac >= 1 && frac <= 3)
                {
                    GetFraction(den_valuedec, frac, ref multi2, ref num);
                }
                else
                {
                    int divider = (int)Math.Pow(10.0, frac) * 100;
                    den_valueint = den_valuedec + Math.Pow(10.0, -frac) * 0.5;
                    if (den_valueint > Math.Pow(10.0, -frac))
                    {
                        multi2 = (int)(den_valueint * divider);
                        gcd = GetGCD(multi2, divider);
                        if (gcd != 0)
                        {
                            num = (int)(multi2 / gcd);
                            multi2 = (int)(divider / gcd);
                        }
                        if (divider == multi2 * 100)
                        {
                            num--;
                            multi2--;
                            gcd = GetGCD(multi2, num);
                            if (gcd != 0)
                            {
                                num /= gcd;
                                multi2 /= gcd;
                            }
                        }
                    }
                }
            }
            else if (multi3Flag == 1)
            {
                if (!dateTime.SetDate(dblValue))
                    isError = true;
                exponent_pos = num_index = den_index = -1;
                isMulti = false;
            }
            else
            {
                multi = 0;

                for (i = dp.Count - 3; i >= 0; i--)
                {
                    if (wkString[dp[i]] == ',' && digit == 0 && num_digit == 0)
                    {
                        multi++;
                    }
                    if (wkString[dp[i]] == 'E' || wkString[dp[i]] == 'e')
                    {
                        den_digit = num_digit;
                        digit = num_digit = 0;
                    }
                    if (wkString[dp[i]] == '0' || wkString[dp[i]] == '#' || wkString[dp[i]] == '?')
                    {
                        if (den_index != -1 && i > den_index)
                        {
                            num_digit++;
                        }
                        else
                        {
                            digit++;
                        }
                    }
                }
                if (multi != 0)
                {
                    dblValue /= Math.Pow(1000.0, multi);
                }

            }
            if (isMulti) dblValue *= 100;
            // Half a unit of the last decimal place is added away from zero so the truncating
            // steps below round. This happens only for non-zero numbers in non-empty, non-General
            // sections without '/' or 'E', and not when section 0 is used and contains '@'.
            // Example: 1.25 with "0.0" becomes 1.3 and renders "1.3".
            if (dblValue != 0 && usedFmt != beforeSpecial - 1 && num_index == -1 && exponent_pos == -1 && sourceString[0] == '\x01' && dp.Count > 2 && !brnFlag[usedFmt])
            {
                dblValue += Math.Pow(0.1, num_digit) * (dblValue < 0 ? -0.5 : 0.5);
            }
            // A negative value that chose section 1 by sign is shown without its minus, leaving
            // the sign to the section's own literal '-'; conditional sections keep the sign.
            if (!patternCol && usedFmt == 1) dblValue *= -1;

            StringBuilder strDouble = null;
            // The value is written in scientific form and its last mantissa digit dropped, which
            // leaves 12 significant digits (15 in doubleMode). Example: 1.5 gives
            // "1.500000000000e+000" and then "1.50000000000e+000"; a leading '-' moves the removed
            // position up by one.
            if (!doubleMode)
            {
                strDouble = new StringBuilder(String.Format("{0:e12}", dblValue));
                if (dblValue < 0)
                {
                    strDouble = strDouble.Remove(14, 1);
                }
                else
                {
                    strDouble = strDouble.Remove(13, 1);
                }
            }
            else
            {
                strDouble = new StringBuilder(String.Format("{0:e15}", dblValue));
                if (dblValue < 0)
                {
                    strDouble = strDouble.Remove(17, 1);
                }
                else
                {
                    strDouble = strDouble.Remove(16, 1);
                }
            }

            // The decimal exponent is read after the 'e'; an exponent beyond ±99 is treated as 0.
            index = strDouble.ToString().IndexOf("e") + 1;
            int exponent;
            int.TryParse(strDouble.ToString().Substring(index), out exponent);
            if (exponent > 99 || exponent < -99) exponent = 0;

            int exponent_ = 0;
            // With 'E' in the format, the exponent is lowered to a multiple of the integer
            // placeholder count digit and the remainder stays in the mantissa. Example: 12345 with
            // "##0.0E+0" has exponent 4 and digit 3, so exponent_ = 3 and exponent = 1, giving
            // 12.3E+3; exponent -4 gives (-4 - 2) / 3 * 3 = -6.
            if (exponent_pos != -1)
            {
                exponent_ = ((exponent < 0) ? exponent - (digit - 1) : exponent) / digit * digit;
                exponent -= exponent_;
                if (dblValue != 0)
                {
                    // Rounding at the last shown mantissa digit: for 12345 above, 10^(3 - 1) * 0.5
                    // = 50 is added before the digits are cut.
                    dblValue += Math.Pow(10.0, exponent_ - num_digit) * (dblValue < 0 ? -0.5 : 0.5);
                }
                strDouble = new StringBuilder(String.Format("{0:e12}", dblValue));
            }

            // In an empty section in plain mode, text, and a zero sent to a section other than the
            // first, render as an empty string.
            if (dp.Count == 2 && sourceMode == 0)
            {
                if (sourceString[0] != '\x01' || saveDblValue == 0 && usedFmt != 0)
                {
                    return "";
                }
                else if (exponent_pos > 10 || exponent_pos < -6)
                {
                    if (exponent_pos > 10)
                    {
                        strDouble = new StringBuilder(String.Format("{0:E5}", dblValue));
                    }
                    if (exponent_pos < -6)
                    {
                        strDouble = new StringBuilder(String.Format("{0:E3}", dblValue));
                    }
                    index = strDouble.ToString().IndexOf("E");
                    if (index >= 0)
                    {
                        strDouble = strDouble.Remove(index + 2, strDouble.Length - (index + 2));
                    }
                    strDouble = strDouble.Insert(0, new string('\x01', 1));
                    return strDouble.ToString();
                }
            }
            // Trailing mantissa zeros are cut, keeping one digit after the point, and the point is
            // then removed to leave bare significant digits. Example: "1.50000000000e+000" becomes
            // "15"; "2.00000000000e+000" becomes "2" when num_digit is 0 and "20" otherwise.
            index = strDouble.ToString().IndexOf("e");
            i = index - 1;
            for (; strDouble[i] == '0'; i--) ;
            if (strDouble[i] == '.') i++;
            index = strDouble.ToString().IndexOf(".");
            strDouble = strDouble.Remove(i + 1, strDouble.Length - (i + 1));

            if (num_digit == 0 && strDouble[strDouble.Length - 1] == '0')
            {
                strDouble = new StringBuilder(strDouble.ToString().Substring(0, strDouble.Length - 1));
            }
            strDouble = strDouble.Remove(index, 1);

            int intDigit, minus;
            char[] doubleArray;
            int k, offset;
            // The point goes back in after exponent + 1 digits, with zeros appended first if there
            // are too few, so at least one digit follows it. Example: "15" with exponent 0 becomes
            // "1.5", "2" becomes "2.0", and "12345" with exponent 4 becomes "12345.0".
            if (exponent >= 0)
            {
                intDigit = strDouble.Length;
                minus = (strDouble[0] == '-') ? 1 : 0;

                if (intDigit - minus <= exponent + 1)
                {
                    doubleArray = new char[intDigit + (exponent - intDigit + 2) + minus];
                    strDouble.CopyTo(0, doubleArray, 0, strDouble.Length);
                    for (k = 0; k < exponent - intDigit + 2 + minus; k++)
                    {
                        doubleArray[intDigit + k] = '0';
                    }
                    strDouble = new StringBuilder(new string(doubleArray, 0, exponent + 2 + minus));
                }
                strDouble = strDouble.Insert(strDouble[0] == '-' ? exponent + 2 : exponent + 1, ".");
            }
            else
            {
                offset = dblValue < 0 ? 1 : 0;
                strDouble = strDouble.Insert(offset, new string('0', -exponent + 1));
                strDouble = strDouble.Remove(offset + 1, 1);
                strDouble = strDouble.Insert(offset + 1, ".");
            }

            // Decimals are cut to num_digit places and trailing zeros removed; the decimal pass
            // later pads with '0' placeholders, so 2.5 with "0.00" still renders "2.50".
            if (num_digit != 0)
            {
                index = strDouble.ToString().IndexOf(".");
                if (index >= 0)
                {
                    if (strDouble.Length > index + num_digit + 1)
                    {
                        strDouble = strDouble.Remove(index + num_digit + 1, strDouble.Length - (index + num_digit + 1));
                    }
                    i = strDouble.Length - 1;

                    while (strDouble[i] != '.' || i > index)
                    {
                        if (strDouble[i] != '0')
                            break;
                        strDouble = strDouble.Remove(i, strDouble.Length - i);
                        i--;
                    }
                }
            }

            string wk_txt;
            bool check;
            bool found;
            int hour;
            int week;
            string cStr;
            // Empty section with a numeric value: the number alone is returned after the marker
            // with a trailing ".0" cut, converted to other numerals in DBNum modes; a non-zero
            // formatNo gives the bare marker instead.
            if (sourceString[0] == '\x01' && dp.Count == 2)
            {
                index = strDouble.ToString().LastIndexOf(".0");
                if (index == strDouble.Length - 2)
                {
                    strDouble = strDouble.Remove(index, strDouble.Length - index);
                }
                i = 0;
                char[] vs = new char[128];
                vs[i++] = '\x01';
                if (formatNo != 0 && fmtList[usedFmt] == "")
                {
                    return new String(vs, 0, i);
                }

                // Modes 1 and 2 write digits one at a time through SetDBNum3 unless the section
                // came from General, which gets place-value characters through SetDBNum; mode 3
                // chooses by the character at index 1.
                switch (sourceMode)
                {
                    case 1:
                    case 2:
                        if (!brnFlag[usedFmt])
                        {
                            strWork = SetDBNum3(strDouble.ToString(), sourceMode);
                        }
                        else
                        {
                            strWork = SetDBNum(strDouble.ToString(), dblValue, sourceMode);
                        }
                        break;
                    case 3:
                        if (strDouble[i] == '\x01')
                        {
                            strWork = SetDBNum3(strDouble.ToString().Substring(i), sourceMode);
                        }
                        else
                        {
                            strWork = SetDBNum(strDouble.ToString(), dblValue, sourceMode);
                        }
                        break;
                    default:
                        strWork = strDouble.ToString();
                        break;
                }
                return new String(vs, 0, i) + strWork;
            }

            // Backward pass: integer-part and date tokens are rendered right to left into
            // work_format_hanji, i being the next free slot from the end. Each case leaves i on
            // the leftmost character it wrote, and the i-- at the bottom moves on; cases that
            // write nothing do i++ first. start_pos is the last integer digit of source, consumed
            // leftwards.
            int word_Length_ = 0;
            int charCount = 0;
            bool checkInt = false;
            source = strDouble.ToString();
            int start_pos = strDouble.ToString().IndexOf(".") - 1;
            char[] work_format_hanji = new char[_MAX_STRING];

            i = 32767;
            // The pass starts at the last token, or just before the 'E', '.' or numerator token
            // when present, later tests winning; tokens from there on are left to the forward
            // pass.
            j = dp.Count - 3;
            if (exponent_pos != -1)
            {
                j = exponent_pos - 1;
            }
            if (den_index != -1)
            {
                j = den_index - 1;
            }
            // Date sections consume no digits from source.
            if (multi3Flag == 1)
            {
                start_pos = -1;
            }
            for (; j >= 0; j--)
            {
                check = false;
                if (isError)
                {
                    break;
                }
                if (char.IsLetter(wkString[dp[j]]))
                {
                    chValue = char.ToUpper(wkString[dp[j]]);
                }
                else
                {
                    chValue = wkString[dp[j]];
                }
                                    
                switch (chValue)
                {
                    // The General placeholder copies the whole number text, decimal point
                    // included.
                    case '\x0f':
                        word_Length_ = source.Length - 1;
                        while (word_Length_ >= 0)
                        {
                            work_format_hanji[i--] = source[word_Length_--];
                        }
                        i++;
                        break;
                    // The quoted token holds both quotes, so for "ab" in quotes the length is 4, i
                    // moves back 1 and the 2 inner characters are copied.
                    case '"':
                        word_Length_ = dp[j + 1] - dp[j] - 1;
                        i -= word_Length_ - 3;
                        Array.Copy(wkString, dp[j] + 1, work_format_hanji, i, word_Length_ - 2);
                        break;
                    #region "A"
                    // Tokens starting with 'A': "AAA" and "AAAA" give short and long weekday names
                    // from FormatDateTime, "AA" is copied as it stands, and AM/PM or A/P pick
                    // their first or second half by the hour.
                    case 'A':
                        if (char.IsLetter(wkString[dp[j] + 1]))
                        {
                            chNext = char.ToUpper(wkString[dp[j] + 1]);
                        }
                        else
                        {
                            chNext = wkString[dp[j] + 1];
                        }
                        if (chNext == 'A')
                        {
                            wk_txt = null;
                            if (char.IsLetter(wkString[dp[j] + 2]))
                            {
                                chNext2 = char.ToUpper(wkString[dp[j] + 2]);
                            }
                            else
                            {
                                chNext2 = wkString[dp[j] + 2];
                            }
                            if (chNext2 == 'A')
                            {
                                char chNext3;
                                if (char.IsLetter(wkString[dp[j] + 3]))
                                {
                                    chNext3 = char.ToUpper(wkString[dp[j] + 3]);
                                }
                                else
                                {
                                    chNext3 = wkString[dp[j] + 3];
                                }

                                // The weekday index comes from the serial value after lowering it
                                // by one unless its fraction is at least 0.5 (mirrored for
                                // negatives), then wrapped into 0 to 6. checkInt limits this
                                // change to once per call because the 'D' case shares it. Example:
                                // 45000.25 gives 44999 % 7 = 3.
                                if (dblValue != 0 && !checkInt)
                                {
                                    double workDoub = dblValue - (long)dblValue;
                                    if (dblValue > 0)
                                    {
                                        if (workDoub < 0.5) dblValue--;
                                    }
                                    else
                                    {
                                        if (workDoub > -0.5) dblValue++;
                                    }
                                    checkInt = true;
                                }
                                week = ((int)dblValue) % 7;
                                if (week < 0)
                                {
                                    week += 7;
                                }

                                if (chNext3 == 'A')
                                {
                                    wk_txt = FormatDateTime.longWeek[week];
                                }
                                else
                                {
                                    wk_txt = FormatDateTime.shortWeek[week];
                                }
                            }
                            if (wk_txt != null)
                            {
                                i -= wk_txt.Length - 1;
                                Array.Copy(wk_txt.ToCharArray(), 0, work_format_hanji, i, wk_txt.Length);
                            }
                            else
                            {
                                word_Length_ = (dp[j + 1] - dp[j]) - 1;
                                i -= word_Length_;
                                Array.Copy(wkString, dp[j], work_format_hanji, i, word_Length_);
                            }
                            break;
                        }
                        // AM/PM token: before hour 12 the first two characters are copied, or one
                        // for A/P; from 12 on, index skips past the '/' to the second half.
                        // Example: "AM/PM" at hour 15 copies "PM" from offset 3.
                        index = dp[j];
                        word_Length_ = 1;
                        if (dateTime.internalHour < 12)
                        {
                            if (wkString[dp[j] + 1] != '/')
                            {
                                word_Length_ = 2;
                            }
                        }
                        else
                        {
                            if (wkString[dp[j] + 1] != '/')
                            {
                                word_Length_ = 2;
                            }
                            index += word_Length_ + 1;
                        }
                        i -= word_Length_ - 1;
                        Array.Copy(wkString, index, work_format_hanji, i, word_Length_);
                        break;
                    #endregion

                    #region "G"
                    // Era: when the next token is a year, the year already written to its right is
                    // overwritten with GetWareki's value; i is first stepped forward by the width
                    // the year case produced, which is why that width is recomputed here. GetNengo
                    // then writes text for the number of 'g' letters to the left.
                    case 'G':
                        if (char.IsLetter(wkString[dp[j + 1]]))
                        {
                            chNext = char.ToUpper(wkString[dp[j + 1]]);
                        }
                        else
                        {
                            chNext = wkString[dp[j + 1]];
                        }
                        if (chNext == 'Y')
                        {
                            word_Length_ = dp[j + 2] - dp[j + 1] - 1;
                            if (word_Length_ <= 2)
                            {
                                hour = dateTime.internalYear % 100;
                                wk_txt = String.Format("{0:D2}", hour);
                            }
                            else
                            {
                                hour = dateTime.internalYear;
                                wk_txt = String.Format("{0:D2}", hour);
                            }
                            switch (sourceMode)
                            {
                                case 1:
                                case 2:
                                    cStr = SetDBNum3(wk_txt, sourceMode);
                                    break;
                                case 3:
                                    cStr = SetDBNum3(wk_txt, 0);
                                    break;
                                default:
                                    cStr = wk_txt;
                                    break;
                            }
                            i += cStr.Length;

                            if (dp[j + 1] - dp[j] - 1 == 1)
                            {
                                wk_txt = dateTime.GetWareki().ToString();
                            }
                            else
                            {
                                wk_txt = String.Format("{0:D2}", dateTime.GetWareki());
                            }
                            switch (sourceMode)
                            {
                                case 1:
                                case 2:
                                    cStr = SetDBNum(wk_txt, dateTime.GetWareki(), sourceMode);
                                    break;
                                case 3:
                                    cStr = SetDBNum3(wk_txt, sourceMode);
                                    break;
                                default:
                                    cStr = wk_txt;
                                    break;
                            }
                            i -= cStr.Length - 1;
                            Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                            i--;

                        }
                        wk_txt = dateTime.GetNengo(dp[j + 1] - dp[j] - 1);
                        i -= wk_txt.Length - 1;
                        Array.Copy(wk_txt.ToCharArray(), 0, work_format_hanji, i, wk_txt.Length);
                        break;
                    #endregion

                    #region "E"
                    // In a date section 'E' writes the era year from GetWareki, unpadded for a
                    // single 'E' and at least two digits for longer runs.
                    case 'E':
                        if (multi3Flag != 1)
                        {
                            i = dp[j];
                            break;
                        }
                        if (dp[j + 1] - dp[j] - 1 == 1)
                        {
                            wk_txt = dateTime.GetWareki().ToString();
                        }
                        else
                        {
                            wk_txt = String.Format("{0:D2}", dateTime.GetWareki());
                        }
                        switch (sourceMode)
                        {
                            case 1:
                            case 2:
                                cStr = SetDBNum(wk_txt, dateTime.GetWareki(), sourceMode);
                                break;
                            case 3:
                                cStr = SetDBNum3(wk_txt, sourceMode);
                                break;
                            default:
                                cStr = wk_txt;
                                break;
                        }
                        i -= cStr.Length - 1;
                        Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        break;
                    #endregion

                    #region Year
                    // One or two 'y' give the last two digits of internalYear and longer runs the
                    // full year; "{0:D2}" keeps a leading zero, so 2005 with "yy" gives "05".
                    // DBNum modes convert these digits one at a time.
                    case 'Y':
                        word_Length_ = dp[j + 1] - dp[j] - 1;
                        if (word_Length_ <= 2)
                        {
                            hour = dateTime.internalYear % 100;
                            wk_txt = String.Format("{0:D2}", hour);
                        }
                        else
                        {
                            hour = dateTime.internalYear;
                            wk_txt = String.Format("{0:D2}", hour);
                        }
                        switch (sourceMode)
                        {
                            case 1:
                            case 2:
                                cStr = SetDBNum3(wk_txt, sourceMode);
                                break;
                            case 3:
                                cStr = SetDBNum3(wk_txt, 0);
                                break;
                            default:
                                cStr = wk_txt;
                                break;
                        }
                        i -= cStr.Length - 1;
                        Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        break;
                    #endregion

                    #region Month
                    // The run length picks the month form: 1 or 2 numeric, 3 shortMonth, 5
                    // veryShortMonth, 4 or 6 and more normalMonth, all indexed by internalMonth -
                    // 1. Only numeric forms go through DBNum conversion, and modes 1 and 2 use
                    // SetDBNum so that months 10 to 12 get place-value characters.
                    case 'M':
                        word_Length_ = dp[j + 1] - dp[j] - 1;
                        switch (word_Length_)
                        {
                            case 1:
                                wk_txt = dateTime.internalMonth.ToString();
                                break;
                            case 2:
                                wk_txt = String.Format("{0:D2}", dateTime.internalMonth);
                                break;
                            case 3:
                                wk_txt = FormatDateTime.shortMonth[dateTime.internalMonth - 1];
                                break;
                            case 5:
                                wk_txt = FormatDateTime.veryShortMonth[dateTime.internalMonth - 1];
                                break;
                            default:
                                wk_txt = FormatDateTime.normalMonth[dateTime.internalMonth - 1];
                                break;
                        }
                        if (word_Length_ < 3)
                        {
                            switch (sourceMode)
                            {
                                case 1:
                                case 2:
                                    cStr = SetDBNum(wk_txt, dateTime.internalMonth, sourceMode);
                                    break;
                                case 3:
                                    cStr = SetDBNum3(wk_txt, 0);
                                    break;
                                default:
                                    cStr = wk_txt;
                                    break;
                            }
                        }
                        else
                        {
                            cStr = wk_txt;
                        }

                        i -= cStr.Length - 1;
                        Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        break;
                    #endregion

                    #region "D"
                    // One or two 'd' give the day number; three or more give the weekday from
                    // shortWeekAlpha or longWeekAlpha, indexed as in the 'A' case.
                    case 'D':
                        if (dblValue != 0 && !checkInt)
                        {
                            double workDoub = dblValue - (long)dblValue;
                            if (dblValue > 0)
                            {
                                if (workDoub < 0.5) dblValue--;
                            }
                            else
                            {
                                if (workDoub > -0.5) dblValue++;
                            }
                            checkInt = true;
                        }
                        word_Length_ = dp[j + 1] - dp[j] - 1;
                        week = ((int)dblValue) % 7;
                        if (week < 0)
                        {
                            week += 7;
                        }
                        switch (word_Length_)
                        {
                            case 1:
                                wk_txt = dateTime.internalDay.ToString();
                                break;
                            case 2:
                                wk_txt = String.Format("{0:D2}", dateTime.internalDay);
                                break;
                            case 3:
                                wk_txt = FormatDateTime.shortWeekAlpha[week];
                                break;
                            default:
                                wk_txt = FormatDateTime.longWeekAlpha[week];
                                break;
                        }
                        if (word_Length_ < 3)
                        {
                            switch (sourceMode)
                            {
                                case 1:
                                case 2:
                                    cStr = SetDBNum(wk_txt, dateTime.internalDay, sourceMode);
                                    break;
                                case 3:
                                    cStr = SetDBNum3(wk_txt, 0);
                                    break;
                                default:
                                    cStr = wk_txt;
                                    break;
                            }
                        }
                        else
                        {
                            cStr = wk_txt;
                        }
                        i -= cStr.Length - 1;
                        Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        break;
                    #endregion

                    #region Hour
                    // With AM/PM present (isColor) the hour is folded to 12-hour form: 0 becomes
                    // 12, 12 stays 12, and 13 to 23 lose 12.
                    case 'H':
                        hour = dateTime.internalHour;
                        if (isColor == true)
                        {
                            if (hour < 12)
                            {
                                hour = hour == 0 ? 12 : hour;
                            }
                            else
                            {
                                hour = hour == 12 ? 12 : hour - 12;
                            }
                        }
                        if (dp[j + 1] - dp[j] - 1 == 1)
                        {
                            wk_txt = hour.ToString();
                        }
                        else
                        {
                            wk_txt = String.Format("{0:D2}", hour);
                        }
                        switch (sourceMode)
                        {
                            case 1:
                            case 2:
                                cStr = SetDBNum(wk_txt, hour, sourceMode);
                                break;
                            case 3:
                                cStr = SetDBNum3(wk_txt, sourceMode);
                                break;
                            default:
                                cStr = wk_txt;
                                break;
                        }
                        i -= cStr.Length - 1;
                        Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        break;
                    #endregion

                    #region Minute
                    // 'N' tokens are the minutes the tokenizer rewrote from 'm'.
                    case 'N':
                        if (dp[j + 1] - dp[j] - 1 == 1)
                        {
                            wk_txt = dateTime.internalMinute.ToString();
                        }
                        else
                        {
                            wk_txt = String.Format("{0:D2}", dateTime.internalMinute);
                        }
                        switch (sourceMode)
                        {
                            case 1:
                            case 2:
                                cStr = SetDBNum(wk_txt, dateTime.internalMinute, sourceMode);
                                break;
                            case 3:
                                cStr = SetDBNum3(wk_txt, sourceMode);
                                break;
                            default:
                                cStr = wk_txt;
                                break;
                        }
                        i -= cStr.Length - 1;
                        Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        break;
                    #endregion

                    #region Second
                    case 'S':
                        if (dp[j + 1] - dp[j] - 1 == 1)
                        {
                            wk_txt = dateTime.internalSecond.ToString();
                        }
                        else
                        {
                            wk_txt = String.Format("{0:D2}", dateTime.internalSecond);
                        }
                        switch (sourceMode)
                        {
                            case 1:
                            case 2:
                                cStr = SetDBNum(wk_txt, dateTime.internalSecond, sourceMode);
                                break;
                            case 3:
                                cStr = SetDBNum3(wk_txt, sourceMode);
                                break;
                            default:
                                cStr = wk_txt;
                                break;
                        }
                        i -= cStr.Length - 1;
                        Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        break;
                    #endregion

                    #region "_"
                    // '_' leaves one space for its argument character; isSpace also keeps a
                    // trailing space when the result is collapsed from "-0" to "0".
                    case '_':
                        work_format_hanji[i] = ' ';
                        isSpace = true;
                        break;
                    #endregion

                    #region "@"
                    // For a numeric value the number text is inserted with a trailing ".0" cut;
                    // otherwise sourceString is copied as given, first character included.
                    case '@':
                        if (sourceString[0] == '\x01' && (sourceStringLength > 1 || saveDblValue != 0))
                        {
                            index = strDouble.ToString().LastIndexOf(".0");
                            if (index == strDouble.Length - 2)
                            {
                                strDouble = strDouble.Remove(index, strDouble.Length - index);
                            }
                            i -= strDouble.Length - 1;
                            Array.Copy(strDouble.ToString().ToCharArray(), 0, work_format_hanji, i, strDouble.Length);
                        }
                        else
                        {
                            i -= sourceString.Length - 1;
                            Array.Copy(sourceString.ToCharArray(), 0, work_format_hanji, i, sourceString.Length);
                        }
                        break;
                    #endregion

                    #region "?"
                    // '?' takes a digit while integer digits remain in source, otherwise it writes
                    // a space.
                    case '?':
                        if (start_pos >= 0 && start_pos != source.Length)
                        {
                            check = true;
                        }
                        else
                        {
                            work_format_hanji[i] = ' ';
                            charCount++;
                        }
                        break;
                    #endregion

                    #region "\"
                    case '\\':
                        work_format_hanji[i] = wkString[dp[j] + 1];
                        break;
                    #endregion

                    #region "["
                    // A bracket token is first matched case-insensitively against colorTable; a
                    // hit sets color and writes nothing. Otherwise the first letter inside picks
                    // elapsed hours, minutes or seconds built from the whole days of the original
                    // value plus dateTime's time fields; "[$" writes its text up to any '-'; any
                    // other bracket writes nothing.
                    case '[':
                        found = false;
                        word_Length_ = dp[j + 1] - dp[j] - 1;
                        cStr = new string(wkString, dp[j], word_Length_);
                        for (k = 0; k < colorTable.Length; k++)
                        {
                            if (string.Compare(colorTable[k].colorName, cStr, true) == 0)
                            {
                                color = (int)colorTable[k].color;
                                found = true;
                                break;
                            }
                        }
                        if (found)
                        {
                            i++;
                            break;
                        }

                        if (char.IsLetter(wkString[dp[j] + 1]))
                        {
                            chValue = char.ToUpper(wkString[dp[j] + 1]);
                        }
                        else
                        {
                            chValue = wkString[dp[j] + 1];
                        }

                        // The padding width is the number of letters inside the brackets: "[hh]"
                        // has token length 4, so cStr is "{0:D2}". Example: 1.5 with "[h]" gives 1
                        // * 24 + 12 = 36 when internalHour is 12.
                        cStr = "{0:" + String.Format("D{0:D}", dp[j + 1] - dp[j] - 3) + "}";
                        switch (chValue)
                        {
                            case 'H':
                                hour = (int)Math.Floor(saveDblValue);
                                wk_txt = String.Format(cStr, Math.Abs(hour * 24 + dateTime.internalHour));
                                i -= wk_txt.Length - 1;
                                Array.Copy(wk_txt.ToCharArray(), 0, work_format_hanji, i, wk_txt.Length);
                                break;
                            case 'M':
                                hour = (int)Math.Floor(saveDblValue);
                                wk_txt = String.Format(cStr, Math.Abs((hour * 24 + dateTime.internalHour) * 60 + dateTime.internalMinute));
                                i -= wk_txt.Length - 1;
                                Array.Copy(wk_txt.ToCharArray(), 0, work_format_hanji, i, wk_txt.Length);
                                break;
                            case 'S':
                                hour = (int)Math.Floor(saveDblValue);
                                wk_txt = String.Format(cStr, (hour * 24 + dateTime.internalHour) * 3600 + dateTime.internalMinute * 60 + dateTime.internalSecond);
                                i -= wk_txt.Length - 1;
                                Array.Copy(wk_txt.ToCharArray(), 0, work_format_hanji, i, wk_txt.Length);
                                break;
                            case '$':
                                word_Length_ = dp[j + 1] - dp[j] - 1;
                                wk_txt = new string(wkString, dp[j], word_Length_);
                                index = wk_txt.IndexOf("-");
                                if (index >= 0)
                                {
                                    wk_txt = wk_txt.Remove(index);
                                }
                                // Example: "[$abc-1]" is cut to "[$abc" and the three characters
                                // after "[$" are copied.
                                i -= wk_txt.Length - 3;
                                Array.Copy(wk_txt.ToCharArray(), 2, work_format_hanji, i, wk_txt.Length - 2);
                                break;
                            default:
                                i++;
                                break;
                        }
                        break;
                    #endregion

                    #region "-"
                    case '-':
                        work_format_hanji[i] = '-';
                        break;
                    #endregion

                    #region "0"
                    // In a date section a run of '0' gives tenths, hundredths or milliseconds by
                    // its length; in a number it takes a digit or pads with '0'.
                    case '0':
                        if (multi3Flag == 1)
                        {
                            switch (dp[j + 1] - dp[j] - 1)
                            {
                                case 1:
                                    wk_txt = (dateTime.internalMilliSecond / 100).ToString();
                                    break;
                                case 2:
                                    wk_txt = String.Format("{0:D2}", dateTime.internalMilliSecond / 10);
                                    break;
                                default:
                                    wk_txt = String.Format("{0:D3}", dateTime.internalMilliSecond);
                                    break;
                            }
                            cStr = wk_txt;
                            i -= cStr.Length - 1;
                            Array.Copy(cStr.ToCharArray(), 0, work_format_hanji, i, cStr.Length);
                        }
                        else
                        {
                            if (start_pos >= 0 && start_pos != source.Length)
                            {
                                check = true;
                            }
                            else
                            {
                                work_format_hanji[i] = '0';
                            }
                        }
                        break;
                    #endregion

                    #region "#"
                    // '#' writes nothing for section 2 chosen by sign, or when no integer digit is
                    // consumed yet and the value's integer part is 0, so "#.00" shows 0.5 as
                    // ".50". Otherwise it takes a digit, but under a fraction only if there is no
                    // fraction result or the original value is at least 1 in size.
                    case '#':
                        if (!patternCol && usedFmt == 2)
                        {
                            i++;
                            break;
                        }
                        if (source[start_pos + 1] == '.' && (int)Math.Abs(dblValue) == 0)
                        {
                            i++;
                            break;
                        }
                        if (start_pos >= 0 && num == 0 && multi2 == 0)
                        {
                            check = true;
                        }
                        if (start_pos >= 0 && num >= 0 && multi2 > 0)
                        {
                            if (saveDblValue >= 1 || saveDblValue <= -1)
                            {
                                check = true;
                            }
                        }
                        if (check)
                        {
                            break;
                        }
                        i++;
                        break;
                    #endregion

                    #region "*"
                    // Fill: the repeat character is written with the '\x04' marker just to its
                    // left.
                    case '*':
                        work_format_hanji[i] = wkString[dp[j] + 1];
                        i--;
                        work_format_hanji[i] = '\x04';
                        break;
                    #endregion

                    #region ","
                    // Commas write nothing here; the digit consumer below inserts grouping
                    // separators when ratioFlag is set.
                    case ',':
                        i++;
                        break;
                    #endregion

                    #region Default~
                    // Remaining tokens, such as ':', '/' or '-' between date parts, are copied as
                    // they stand.
                    default:
                        word_Length_ = dp[j + 1] - dp[j] - 1;
                        i -= word_Length_ - 1;
                        Array.Copy(wkString, dp[j], work_format_hanji, i, word_Length_);
                        break;
                    #endregion
                }

                #region check
                // Digit consumer: each integer placeholder takes one digit from the right of
                // source, and the leftmost (digit reaching 0) takes all that remain, any '-'
                // included. With ratioFlag a ',' goes in after every third digit unless only '-'
                // is left. Example: 1234567 with "#,##0" takes 7, 6, 5, then 4321, giving
                // "1,234,567".
                if (check)
                {
                    digit--;
                    while (start_pos >= 0)
                    {
                        work_format_hanji[i] = source[start_pos];
                        start_pos--;
                        charCount++;
                        // With a '?' placeholder and a zero value the written digit is replaced by
                        // a space.
                        if (wkString[dp[j]] == '?' && saveDblValue == 0)
                        {
                            work_format_hanji[i] = ' ';
                        }
                        if (ratioFlag && charCount % 3 == 0 && start_pos >= 0 && source[start_pos] != '-')
                        {
                            i--;
                            work_format_hanji[i] = ',';
                        }
                        i--;
                        if (digit != 0) break;
                    }
                    // i++ undoes the last i-- so the decrement at the bottom of the loop lands
                    // just left of the leftmost digit.
                    i++;
                    check = false;
                }
                #endregion

                i--;
            }

            // The result starts with '\x01' for numeric output from a section without '@', and
            // '\x02' otherwise.
            if (beforeSpecial == 0 && sourceString[0] == '\x01')
            {
                work_format_hanji[i] = '\x01';
            }
            else
            {
                work_format_hanji[i] = '\x02';
            }

            // The rendered text is moved from the end of the buffer to its start, clearing the old
            // slots, and i becomes its length.
            j = 0;
            for (k = i; k < _MAX_STRING; k++)
            {
                work_format_hanji[j] = work_format_hanji[k];
                work_format_hanji[k] = '\0';
                j++;
            }

            i = j;

            string strX;
            bool showInt = true;
            // Fraction: the numerator placeholder tokens between den_index and num_index are
            // joined into a pattern for the recursive call; showInt becomes true if any is '0' or
            // '?', which keep a zero numerator visible.
            if (num_index != -1)
            {
                isFraction = true;
                showInt = false;

                StringBuilder strbuild = new StringBuilder();
                for (j = den_index; j < num_index; j++)
                {
                    if (wkString[dp[j]] == '?' || wkString[dp[j]] == '0')
                    {
                        showInt = true;
                    }
                    word_Length_ = dp[j + 1] - dp[j] - 1;
                    strbuild.Append(new string(wkString, dp[j], word_Length_));
                }
                strDouble = strbuild;

                // check1
                if (Math.Abs(saveDblValue * Math.Pow(10, frac)) <= 1 || (Math.Abs(saveDblValue) < 1 && multi3Flag != 1 && num == 0))
                {
                    // A value too small for the fraction (|value| * 10^frac at most 1, or a zero
                    // numerator for a value below 1 in size) returns the marker, '-' for
                    // negatives, "0" and frac * 2 + 2 spaces. Example: 0.001 with "# ?/?" gives
                    // 0.01, so "0" and four spaces follow the marker.
                    i = 0;
                    char[] vs = new char[128];
                    vs[i++] = '\x01';

                    if (saveDblValue < 0)
                        vs[i++] = '-';
                    vs[i++] = '0';

                    for (j = 0; j < frac * 2 + 2; j++)
                    {
                        vs[i++] = ' ';
                    }

                    return new String(vs, 0, i);
                }
                // check2
                if (showInt || num != 0)
                {
                    // For a negative value between -1 and 0 the backward pass wrote no sign, so "-
                    // " is put before the numerator.
                    showInt = true;
                    if (saveDblValue < 0 && saveDblValue > -1 && num != 0 && multi2 != 0)
                    {
                        work_format_hanji[i++] = '-';
                        work_format_hanji[i++] = ' ';
                    }

                    // The numerator is rendered by a recursive call with the joined pattern and
                    // formatNo -1, which skips the built-in shortcut; the marker at the front of
                    // its result is removed before copying.
                    wk_txt = new string('\x01', 1);
                    StringBuilder wkNum = new StringBuilder(Format.FormatString(wk_txt, num, strDouble.ToString(), -1, ref color, ref isDateTime, doubleMode));
                    wkNum = wkNum.Remove(0, 1);
                    wkNum.CopyTo(0, work_format_hanji, i, wkNum.Length);
                    i += wkNum.Length;
                }
            }

            // Forward pass for decimals, exponent digits and the denominator: tokens from '.', 'E'
            // or '/' to the end are written left to right, reading digits from strDouble at
            // start_pos. For a fraction strDouble becomes the denominator text, and start_pos is 0
            // because the numerator pattern has no '.'.
            if (exponent_pos != -1 || den_index != -1 || num_index != -1)
            {
                start_pos = strDouble.ToString().IndexOf(".") + 1;
                if (num_index != -1)
                {
                    if (multi2 != 0)
                    {
                        // A '?' denominator is written unpadded and other placeholders zero-padded
                        // to frac digits, so 4 with "00" gives "04".
                        if (wkString[dp[num_index + 1]] == '?')
                        {
                            strDouble = new StringBuilder(multi2.ToString());
                        }
                        else
                        {
                            strX = "{0:" + String.Format("D{0:D}", frac) + "}";
                            strDouble = new StringBuilder(String.Format(strX, multi2));
                        }
                    }
                    else
                    {
                        // Without a fraction result, the placeholders after '/' fall back to their
                        // padding forms.
                        start_pos = -1;
                    }
                }
                j = exponent_pos;
                if (den_index != -1)
                {
                    j = den_index;
                }
                if (num_index != -1)
                {
                    j = num_index;
                }

                // Every iteration advances i, so cases that write nothing step it back first.
                for (k = j; k < dp.Count - 2; k++, i++)
                {
                    chValue = wkString[dp[k]];
                    switch (chValue)
                    {
                        case '"':
                            word_Length_ = dp[k + 1] - dp[k] - 1;
                            Array.Copy(wkString, dp[k] + 1, work_format_hanji, i, word_Length_ - 2);
                            i += word_Length_ - 2;
                            break;
                        case '#':
                            // When the numerator is hidden, '#' writes nothing; a space read from
                            // strDouble is skipped as well.
                            if (!showInt)
                            {
                                i--;
                            }
                            else if (start_pos != -1 && start_pos < strDouble.Length)
                            {
                                if (strDouble[start_pos] == ' ')
                                {
                                    i--;
                                }
                                else
                                {
                                    work_format_hanji[i] = strDouble[start_pos];
                                }
                                start_pos++;
                            }
                            else
                            {
                                i--;
                            }
                            break;
                        case '0':
                            // '0' writes the next digit, or '0' once the digits run out or a space
                            // is read; this is how trailing zeros trimmed earlier come back.
                            if (start_pos != -1 && start_pos < strDouble.Length)
                            {
                                if (strDouble[start_pos] == ' ')
                                {
                                    work_format_hanji[i] = '0';
                                }
                                else
                                {
                                    work_format_hanji[i] = strDouble[start_pos];
                                }
                                start_pos++;
                            }
                            else
                            {
                                work_format_hanji[i] = '0';
                            }
                            break;
                        case '?':
                            if (start_pos != -1 && start_pos < strDouble.Length)
                            {
                                work_format_hanji[i] = strDouble[start_pos];
                                start_pos++;
                            }
                            else
                            {
                                work_format_hanji[i] = ' ';
                            }
                            break;
                        case '.':
                            work_format_hanji[i] = '.';
                            isDot = true;
                            break;
                        // The slash becomes a space when there is no denominator and '?' follows,
                        // or when the numerator is 0 with a fixed denominator.
                        case '/':
                            if (!showInt)
                            {
                                i--;
                            }
                            else
                            {
                                if (multi2 == 0 && wkString[dp[k + 1]] == '?')
                                {
                                    work_format_hanji[i] = ' ';
                                }
                                else if (num == 0 && wkString[dp[k + 1]] >= '1' && wkString[dp[k + 1]] <= '9')
                                {
                                    work_format_hanji[i] = ' ';
                                }
                                else
                                {
                                    work_format_hanji[i] = wkString[dp[k]];
                                }
                            }
                            break;
                        case '_':
                            work_format_hanji[i] = ' ';
                            isSpace = true;
                            break;
                        case '*':
                            // In this pass the fill marker is written first and the fill character
                            // after it, giving the same order as the backward pass.
                            work_format_hanji[i++] = '\x04';
                            work_format_hanji[i] = wkString[dp[k] + 1];
                            break;
                        case '\\':
                            work_format_hanji[i] = wkString[dp[k] + 1];
                            break;
                        case ',':
                            i--;
                            break;
                        // 'E' writes itself, then '-' or '+' from exponent_ in place of the
                        // format's sign, and switches strDouble to the exponent's magnitude padded
                        // to den_digit so the following placeholders read it. Example: 12345 with
                        // "0.00E+00" continues with "04", giving "1.23E+04".
                        case 'E':
                        case 'e':
                            work_format_hanji[i] = wkString[dp[k]];
                            i++;
                            start_pos = 0;

                            if (exponent_ < 0)
                            {
                                work_format_hanji[i] = '-';
                            }
                            else
                            {
                                work_format_hanji[i] = '+';
                            }
                            cStr = "{0:" + String.Format("D{0:D}", den_digit) + "}";
                            strDouble = new StringBuilder(String.Format(cStr, Math.Abs(exponent_)));
                            break;
                        case '[':
                            chNext = wkString[dp[k] + 1];
                            switch (chNext)
                            {
                                case '$':
                                    word_Length_ = dp[k + 1] - dp[k] - 1;
                                    wk_txt = new string(wkString, dp[k], word_Length_);
                                    index = wk_txt.IndexOf("-");
                                    if (index >= 0)
                                    {
                                        wk_txt = wk_txt.Remove(index);
                                    }
                                    Array.Copy(wk_txt.ToCharArray(), 2, work_format_hanji, i, wk_txt.Length - 2);
                                    i += wk_txt.Length - 3;
                                    break;
                                default:
                                    i--;
                                    break;
                            }
                            break;
                        // A fixed denominator is blanked to spaces when the numerator is 0; other
                        // tokens are copied as they stand.
                        default:
                            word_Length_ = dp[k + 1] - dp[k] - 1;
                            if (num == 0 && chValue >= '1' && chValue <= '9')
                            {
                                for (int n = 0; n < word_Length_; n++)
                                {
                                    work_format_hanji[i++] = ' ';
                                }
                                i--;
                            }
                            else
                            {
                                Array.Copy(wkString, dp[k], work_format_hanji, i, word_Length_);
                                i += word_Length_ - 1;
                            }
                            break;
                    }
                }
            }

            // A numeric result beginning with "-0", when no fraction or decimal point was written,
            // is replaced by "0", plus a space if '_' was used.
            if (work_format_hanji[0] == '\x01' && work_format_hanji[1] == '-'
                && work_format_hanji[2] == '0' && !isFraction && !isDot)
            {
                i = 0;
                char[] vs = new char[16];
                vs[i++] = '\x01';
                vs[i++] = '0';
                if (isSpace)
                {
                    vs[i++] = ' ';
                }

                strWork = new String(vs, 0, i);
            }
            else
            {
                strWork = new String(work_format_hanji, 0, i);
                // DBNum conversion of the whole text for non-date output; date fields were
                // converted one by one above. Mode 3 here always maps to full-width digits.
                if (multi3Flag <= 0)
                {
                    switch (sourceMode)
                    {
                        case 1:
                        case 2:
                            if (!brnFlag[usedFmt])
                            {
                                strWork = SetDBNum3(strWork, sourceMode);
                            }
                            else
                            {
                                strWork = SetDBNum(strWork, dblValue, sourceMode);
                            }
                            break;
                        case 3:
                            strWork = SetDBNum3(strWork, 0);
                            break;
                    }
                }
            }

            // Only this path assigns isDateTime; the early returns above leave the caller's value
            // unchanged.
            isDateTime = multi3Flag == 1;
            return strWork;
        }

        /// <summary>
        /// Renders a value with a built-in format number through .NET formatting. A leading '\x02'
        /// or format 49 passes the text through; otherwise markers are stripped, and a zero value
        /// whose text is not "0" is passed through too. Results start with '\x01' for formatted
        /// output and '\x02' for passed-through text.
        /// </summary>
        public static string BuiltinFormatString(string sourceString, double dblValue, int formatNo, ref int color, ref bool isDateTime, bool doubleMode)
        {
            string result = "";
            bool numType = false;

            if (string.IsNullOrEmpty(sourceString))
            {
                return "";
            }

            // 数字の場合
            if (sourceString[0] == '\x02' || formatNo == 49)
            {
                numType = true;
            }
            else  // 文字列の場合
            {
                if (sourceString[0] == '\x01')
                {
                    sourceString = sourceString.Replace('\x01'.ToString(), "").Trim();
                }
                // Example: "abc" arriving with value 0 is passed through, while "0" with value 0
                // is formatted.
                if (dblValue == 0 && sourceString.CompareTo("0") != 0)
                {
                    numType = true;
                }
            }

            if (!numType)
            {
                switch (BuiltinNumFmt[formatNo, 0])
                {
                    case "0":
                        // A .NET custom numeric format under the current culture; a '*' in the
                        // output becomes the '\x04' fill marker, and a literal "[Red]" sets color
                        // 10 and is removed.
                        result = dblValue.ToString(BuiltinNumFmt[formatNo, 1]);
                        if (result.IndexOf("*") >= 0)
                        {
                            result = result.Replace("*", '\x04'.ToString());
                        }
                        if (result.IndexOf("[Red]") >= 0)
                        {
                            color = 10;
                            result = result.Replace("[Red]", "");
                        }
                        break;
                    case "1":
                    case "2":
                        // Serial values below 61 are moved up one day before FromOADate; format 46
                        // moves them back before counting whole days.
                        if (dblValue < 61)
                        {
                            dblValue++;
                        }

                        DateTime dateTimeValue = new DateTime(0);
                        // A value FromOADate rejects gives an empty result, which is still
                        // prefixed with '\x01'.
                        try
                        {
                            dateTimeValue = DateTime.FromOADate(dblValue);
                        }
                        catch
                        {
                            result = "";
                            break;
                        }

                        // Format 47 ("mm:ss.f") adds 50 ms before formatting; the others round to
                        // the nearest second.
                        if (formatNo == 47)
                        {
                            // セルに１秒未満が残る様なので切り上げ処理
                            dateTimeValue = dateTimeValue.AddMilliseconds(50);
                        }
                        else
                        {
                            if (dateTimeValue.Millisecond >= 500)
                                dateTimeValue = dateTimeValue.AddSeconds(1);
                        }

                        // Kind "1" formats with en-US names; kind "2" uses ja-JP with the Japanese
                        // calendar, so "g" is an era name and "y" the year within the era.
                        if (BuiltinNumFmt[formatNo, 0] == "1")
                        {
                            result = dateTimeValue.ToString(BuiltinNumFmt[formatNo, 1], CultureInfo.CreateSpecificCulture("en-US"));	
                        }
                        else
                        {
                            CultureInfo culture = new CultureInfo("ja-JP", true);
                            culture.DateTimeFormat.Calendar = new JapaneseCalendar();
                            result = dateTimeValue.ToString(BuiltinNumFmt[formatNo, 1], culture);

                            // Format 57 prepends a Latin letter: A to Z are tried in order with
                            // GetEra, and the first one naming the value's era is used; nothing is
                            // added when no letter matches.
                            if( formatNo == 57 ){
                                string str = "ABCDEFGHIJKLMNOPQRSTUVWXYZ";
                                DateTimeFormatInfo inf = culture.DateTimeFormat;
                                inf.Calendar = new JapaneseCalendar();
                                int n = inf.Calendar.GetEra(dateTimeValue);
                                for( int i=0; i<str.Length; i++ ){
                                    if( inf.GetEra(str[i].ToString()) == n ){
                                        char c = str[i];
                                        result = c + result;
                                        break;
                                    }
                                }
                            }
                        }

                        // 経過時間の場合
                        switch (formatNo)
                        {
                            // Format 46 ("H:mm:ss") becomes elapsed time: whole days * 24 are
                            // added to the hour before the first ':'. Example: 1.5 gives
                            // "12:00:00" from .NET, then "36:00:00".
                            case 46:
                                if (dblValue < 61)
                                {
                                    dblValue--;
                                }
                                int day = (int)Math.Floor(dblValue);
                                int timeDay = Convert.ToInt32(result.Substring(0, result.IndexOf(":")));
                                result = (day * 24 + timeDay).ToString() + result.Substring(result.IndexOf(":"));
                                break;
                        }

                        // 日時型に設定
                        isDateTime = true;
                        break;
                }
            }
            else
            {
                // Markers are removed; formats 41 to 44 get a space on each side of the text.
                if( sourceString.Length > 0 && sourceString[0] == '\x02' ){
                    sourceString = sourceString.Replace("\x0002", "");
                }
                if( sourceString.Length > 0 && sourceString[0] == '\x01' ){
                    sourceString = sourceString.Replace("\x0001", "");
                }
                if( formatNo >= 41 && formatNo <= 44 ){
                    result = " "+sourceString +" ";
                }else{
                    result = sourceString;
                }
            }
            if (!numType)
            {
                result = '\x0001' + result;
            }
            else
            {
                result = '\x0002' + result;
            }

            return result;
        }

        /// <summary>
        /// Takes one section of a header or footer string, pos 0, 1 or 2 for the text after &amp;L,
        /// &amp;C or &amp;R, and splits it into TextInfo runs. Font codes start a new run with the
        /// current style, and field codes are replaced by values. Returns null for empty input, a
        /// missing section code or nothing after it.
        /// </summary>
        public static TextInfo[] FormatHeaderFooterString(string sourceString, int pos, int pageNumber, int totalPage, string sheetName)
        {
            // ヘッダー/フッターフォーマットの取得
            if (string.IsNullOrEmpty(sourceString))
            {
                return null;
            }

            #region チェック
            // Input is cut to 255 characters; if the character at 255 is half of a surrogate pair
            // the cut moves to 254, so a pair on the limit is not split.
            if (sourceString.Length > 255)
            {
                if (Char.IsSurrogate(sourceString, 255))
                {
                    sourceString = sourceString.Remove(254);
                }
                else
                {
                    sourceString = sourceString.Remove(255);
                }
            }
            #endregion

            int count = 0;

            string workf;
            int len_f;
            bool specialf = false;
            // Style carried from run to run: m_style bits toggled by &B 1, &I 2, &S 4, &X 8 and &Y
            // 16; m_uline set to 1 or 2 by &U and &E; m_point the size and m_font the name, null
            // until a font code.
            byte m_style = 0;
            byte m_uline = 0;
            double m_point = 0;
            string m_font = null;
            StringBuilder o_sb = new StringBuilder();
            List<TextInfo> result = new List<TextInfo>();
            TextInfo now = new TextInfo();
            now.fontColor = 8;
            now.textColor = Color.Empty;

            switch (pos)
            {
                case 0:
                    count = IndexOf(sourceString, "&L");
                    if (count < 0)
                    {
                        return null;
                    }
                    break;
                case 1:
                    count = IndexOf(sourceString, "&C");
                    if (count < 0)
                    {
                        return null;
                    }
                    break;
                case 2:
                    count = IndexOf(sourceString, "&R");
                    if (count < 0)
                    {
                        return null;
                    }
                    break;
            }

            // The section text starts right after its two-character code; IndexOf skips codes
            // preceded by a doubled '&'.
            workf = sourceString.Substring(count + 2);
            if (string.IsNullOrEmpty(workf))
            {
                return null;
            }
            len_f = workf.Length;
            // The section ends at the next &L, &C or &R, or at a '&' that is the last character.
            for (count = 0; count < len_f; count++)
            {
                if (workf[count] == '&')
                {
                    if (workf.Length < count + 2 || workf[count + 1] == 'L' || workf[count + 1] == 'C' || workf[count + 1] == 'R')
                    {
                        break;
                    }

                    // errf stays true for formatting codes; continue skips them, so several codes
                    // in a row fold into the run started by the next printed character.
                    bool errf = true;
                    switch (workf[count + 1])
                    {
                        case 'U':
                            specialf = true;
                            m_uline = m_uline == 1 ? (byte)0 : (byte)1;
                            count++;
                            break;

                        case 'E':
                            specialf = true;
                            m_uline = m_uline == 2 ? (byte)0 : (byte)2;
                            count++;
                            break;

                        case 'X':
                            specialf = true;
                            // &X and &Y exclude each other: each clears the other's bit, then
                            // toggles its own.
                            m_style = (m_style & 16) > 0 ? (byte)(m_style - 16) : m_style;
                            m_style = (m_style & 8) > 0 ? (byte)(m_style - 8) : (byte)(m_style + 8);
                            count++;
                            break;

                        case 'Y':
                            specialf = true;
                            m_style = (m_style & 8) > 0 ? (byte)(m_style - 8) : m_style;
                            m_style = (m_style & 16) > 0 ? (byte)(m_style - 16) : (byte)(m_style + 16);
                            count++;
                            break;

                        case 'B':
                            specialf = true;
                            m_style = (m_style & 1) > 0 ? (byte)(m_style - 1) : (byte)(m_style + 1);
                            count++;
                            break;

                        case 'I':
                            specialf = true;
                            m_style = (m_style & 2) > 0 ? (byte)(m_style - 2) : (byte)(m_style + 2);
                            count++;
                            break;

                        case 'S':
                            specialf = true;
                            m_style = (m_style & 4) > 0 ? (byte)(m_style - 4) : (byte)(m_style + 4);
                            count++;
                            break;

                        // The quoted font code: nowGChar runs from the opening quote to just
                        // before the closing one, so the name starts at index 1 and ends before
                        // the first ','. The style is reset, then bold or italic is set when the
                        // Japanese words for them appear after the first character.
                        case '"':
                            specialf = true;
                            int contCount = workf.IndexOf("\"", count + 2);
                            string nowGChar = workf.Substring(count + 1, (contCount - count - 1));
                            count = contCount;

                            int hifunCount = nowGChar.IndexOf(",");
                            if(hifunCount != -1){
                                m_font = nowGChar.Substring(1, hifunCount - 1);
                            }else{
                                m_font = nowGChar.Substring(1);
                            }

                            m_style = 0;
                            if (nowGChar.IndexOf("太字") > 0)
                            {
                                m_style |= 1;
                            }
                            if (nowGChar.IndexOf("斜体") > 0)
                            {
                                m_style |= 2;
                            }
                            break;

                        default:
                            // One or two digits after '&' set the point size; a third digit is
                            // printed as text. Example: "&12Title" sets 12.
                            if (workf[count + 1] >= '0' && workf[count + 1] <= '9')
                            {
                                specialf = true;
                                m_point = workf[count = count + 1] - 48;
                                if (workf.Length > count + 1 && workf[count + 1] >= '0' && workf[count + 1] <= '9')
                                {
                                    m_point = m_point * 10 + (workf[count + 1] - 48);
                                    count++;
                                }
                            }
                            else
                            {
                                // Any other code is not a formatting code and is handled as a
                                // field code below.
                                errf = false;
                            }
                            break;
                    }
                    if (errf)
                    {
                        continue;
                    }
                }

                // On the first printed character after formatting codes, the gathered text closes
                // the current run, which is added only if non-empty, and a new run takes the
                // current style.
                if (specialf)
                {
                    specialf = false;
                    if (o_sb != null && o_sb.Length > 0)
                    {
                        now.text = o_sb.ToString();
                        o_sb.Length = 0;
                        result.Add(now);
                    }
                    now = new TextInfo();
                    now.fontColor = 8;
                    now.textColor = Color.Empty;
                    now.fontStyle = m_style;
                    now.fontULine = m_uline;
                    now.fontName = m_font;
                    now.fontPoint = m_point;
                }

                // Field codes append text: &D the current date as year/month/day, &T hour:minute
                // with the minute padded, &F the fixed text "(FileName)", &A sheetName, &N
                // totalPage and && a single '&'. An unknown letter appends nothing and is printed
                // itself on the next iteration.
                if ((workf[count] == '&'))
                {
                    var nowTime = DateTime.Now;
                    char nextChar2;
                    switch (workf[count + 1])
                    {
                        case 'D':
                        case 'd':
                            o_sb.Append(String.Format("{0}/{1}/{2}", nowTime.Year, nowTime.Month, nowTime.Day));
                            count++;
                            break;

                        case 'T':
                        case 't':
                            o_sb.Append(String.Format("{0}:{1:D2}", nowTime.Hour, nowTime.Minute));
                            count++;
                            break;

                        case 'F':
                        case 'f':
                            o_sb.Append("(FileName)");
                            count++;
                            break;

                        case 'A':
                        case 'a':
                            o_sb.Append(sheetName);
                            count++;
                            break;

                        case 'P':
                        case 'p':
                            // &P adds pageNumber plus an optional signed offset written right
                            // after it; the count adjustments leave count on the last offset digit
                            // before the increments. Example: "&P+2" on page 3 appends "5".
                            int sa = 0;
                            if (workf.Length > count + 2)
                            {
                                if (workf[count + 2] == '+' || workf[count + 2] == '-')
                                {
                                    nextChar2 = workf[count + 2];
                                    count += 3;
                                    for (; count < len_f; count++)
                                    {
                                        if (workf[count] < '0' || workf[count] > '9')
                                        {
                                            break;
                                        }
                                        sa = sa * 10 + workf[count] - 48;
                                    }
                                    count -= 2;
                                    if (nextChar2 == '-')
                                    {
                                        sa *= -1;
                                    }
                                }
                            }
                            string pageNumString = (pageNumber + sa).ToString();
                            o_sb.Append(pageNumString);
                            count++;
                            break;

                        case 'N':
                        case 'n':
                            o_sb.Append(totalPage.ToString());
                            count++;
                            break;

                        case '&':
                            o_sb.Append("&");
                            count++;
                            break;
                    }
                }
                else
                {
                    o_sb.Append(workf[count]);
                }
            }

            // The last run always receives the final style and text and is added even when its
            // text is empty.
            now.fontStyle = m_style;
            now.fontULine = m_uline;
            now.fontName = m_font;
            now.fontPoint = m_point;
            now.text = o_sb.ToString();
            result.Add(now);
            return result.ToArray();
        }

        /// <summary>
        /// 指定した配列から"&"が最初に出現する位置を返す（ヘッダーフッター編集で使用）
        /// </summary>
        /// <param name="searchString">検索対象の文字列</param>
        /// <param name="keyWord">キーワード</param>
        /// <returns></returns>
        private static int IndexOf(string searchString, string keyWord)
        {
            // After a first-character match whose second character differs, the next character is
            // skipped, so in "&&L" the search for "&L" finds nothing. The appended '\0' lets i + 1
            // be read at the last position.
            int intResult = searchString.Length;

            // 終端記号を追加
            searchString += '\0';

            for (int i = 0; i < intResult; i++)
            {
                // 検索文字列１文字目のチェック
                if (searchString[i] == keyWord[0])
                {
                    // 検索文字列２文字目のチェック
                    if (searchString[i + 1] == keyWord[1])
                    {
                        return i;
                    }
                    else
                    {
                        // &&のチェック
                        i++;
                    }
                }
            }
            // キーワードを見つけられなかった場合、-1を返す
            return -1;
        }

        //最大公約数の算出
        private static int GetGCD(int a, int b)
        {
            int ret;

            // Zero in either argument returns 0, which callers test before dividing.
            if (a == 0 || b == 0)
            {
                return 0;
            }

            // Subtraction form of Euclid's method: the larger is reduced by the smaller until one
            // divides the other. Example: 12 and 18 give 18 - 12 = 6, then 12 % 6 == 0, so 6.
            while (true)
            {
                if (a > b)
                {
                    if ((a % b) == 0)
                    {
                        ret = b;
                        return ret;
                    }
                    a -= b;
                }
                else if (b > a)
                {
                    if ((b % a) == 0)
                    {
                        ret = a;
                        return ret;
                    }
                    b -= a;
                }
                else if (a == b)
                {
                    break;
                }
            }
            ret = a;
            return ret;
        }

        /// <summary>
        /// Best-fit fraction for the fractional part dbl with denominators 2 to 10^digit - 1,
        /// written to den and num; the return value is always 0.
        /// </summary>
        private static int GetFraction(double dbl, int digit, ref int den, ref int num)
        {
            int to10 = (int)Math.Pow(10, digit);
            // to_an is 10 for one digit and 10^digit raised to digit otherwise, 10,000 for two.
            int to_an = digit == 1 ? to10 : (int)Math.Pow(to10, digit);
            int n, wk;
            int div = 100 * to_an;
            int rem = 0;
            int den2 = 2;
            // dec is dbl scaled by 100 * to_an and rem the same scale of 1 / den2, so n = dec /
            // rem is the floor numerator and wk what is left. An exact fit stops; otherwise the
            // smallest remainder wins, later denominators on ties. Example: 0.3 with one digit
            // gives dec 300, then 4 (left 50) and 7 (n 2, left 16), so 2/7.
            int dec = (int)(dbl * (100 * to_an));

            if (dec > 0)
            {
                for (; den2 < to10; den2++)
                {
                    rem = (int)(1.0 / den2 * (to_an * 100));
                    n = dec / rem;
                    wk = dec % rem;
                    if (wk == 0 && n != 0)
                    {
                        num = n;
                        den = den2;
                        break;
                    }
                    if (wk <= div && n != 0)
                    {
                        num = n;
                        den = den2;
                        div = wk;
                    }
                }
            }

            // The result is reduced by GetGCD; when dec is 0, num and den keep the caller's
            // values.
            int gcd = GetGCD(num, den);
            den = (gcd != 0) ? den / gcd : den;
            num = (gcd != 0) ? num / gcd : num;

            return 0;
        }

        /// <summary>
        /// Writes the integer digits of sourceString with place-value characters, taking their
        /// count from dbl's own text. Zero, non-zero values below 1 in size and text containing ','
        /// go to SetDBNum3 digit by digit instead, with mode 3 mapped to full-width digits.
        /// </summary>
        private static string SetDBNum(string sourceString, double dbl, int dbNum)
        {
            int i, j, k, len, l, lenn;
            bool first;
            string dbl_s;
            string[] ssPlace;
            string[] ssNum;
            double abdbl = dbl < 0 ? -dbl : dbl;

            if (String.IsNullOrEmpty(sourceString))
            {
                return "";
            }

            if (dbl == 0 || sourceString.IndexOf(",") >= 0 || (abdbl > 0 && abdbl < 1))
            {
                if (dbNum == 3)
                {
                    return SetDBNum3(sourceString, 0);
                }
                return SetDBNum3(sourceString, dbNum);
            }

            switch (dbNum)
            {
                case 1:
                    ssPlace = ssPlace1;
                    ssNum = ssNum1;
                    break;
                case 2:
                    ssPlace = ssPlace2;
                    ssNum = ssNum2;
                    break;
                default:
                    ssPlace = ssPlace1;
                    ssNum = ssNum3;
                    break;
            }

            dbl_s = dbl.ToString();
            len = dbl_s.Length;
            char[] cs = new char[len * 2 + (sourceString.Length - len)];

            for (i = 0; i < len; i++)
            {
                if (dbl_s[i] == '.') break;
            }
            // i becomes the number of integer digits, one less for the '-' in dbl's text.
            if (dbl < 0) i--;
            first = true;
            j = 0;
            k = 0;
            while (i > 0)
            {
                if (sourceString[j] < '0' || sourceString[j] > '9')
                {
                    cs[k++] = sourceString[j];
                }
                else
                {
                    i--;
                    l = sourceString[j] - 48;
                    // A 1 before a place character is dropped except in mode 2, and a zero at a
                    // four-place boundary writes the group unit only while first is set. Example:
                    // 12 gives 十二 in mode 1 and 壱拾弐 in mode 2, and 20000000 gives 二千万.
                    if (l == 0 && i % 4 == 0 || l == 1 && dbNum != 2 && i % 4 != 0)
                    {
                        if (first && String.IsNullOrEmpty(ssPlace[i]) == false)
                        {
                            cs[k++] = ssPlace[i][0];
                        }
                        first = l == 0 ? false : true;
                    }
                    else if (l != 0)
                    {
                        cs[k++] = ssNum[l][0];
                        if (i != 0)
                        {
                            cs[k++] = ssPlace[i][0];
                        }
                        if (dbNum == 1)
                        {
                            first = true;
                        }
                        else
                        {
                            // In mode 2 first is cleared after a digit at a group boundary, so the
                            // zeros that follow add no extra group unit.
                            first = i % 4 == 0 ? false : true;
                        }
                    }
                }
                j++;
            }
            // Characters after the integer digits, such as a decimal part, are copied with digits
            // converted one by one, stopping when len, dbl's text length less the characters
            // already used, runs out.
            lenn = sourceString.Length;
            len -= j;
            if (j < lenn)
            {
                for (; j < lenn; j++)
                {
                    if (sourceString[j] < '0' || sourceString[j] > '9')
                    {
                        cs[k++] = sourceString[j];
                    }
                    else
                    {
                        if (len == 0)
                            break;
                        len--;
                        cs[k++] = ssNum[sourceString[j] - 48][0];
                    }
                }
            }

            return new String(cs, 0, k);
        }

        /// <summary>
        /// Replaces each ASCII digit with the same-index entry of a numeral table, 0 selecting
        /// full-width digits, 1 the DBNum1 characters and any other value the DBNum2 characters;
        /// other characters are kept. Example: "2024" in mode 0 becomes four full-width digits.
        /// </summary>
        private static string SetDBNum3(string sourceString, int dbNum)
        {
            string[] ssNum = ssNum3;
            switch (dbNum)
            {
                case 0:
                    break;
                case 1:
                    ssNum = ssNum1;
                    ssNum[0] = "\x3007";
                    break;
                default:
                    ssNum = ssNum2;
                    ssNum[0] = "\x3007";
                    break;
            }

            int len = sourceString.Length;
            char[] cs = new char[len * 2];
            int i;
            for (i = 0; i < len; i++)
            {
                if (sourceString[i] < '0' || sourceString[i] > '9')
                {
                    cs[i] = sourceString[i];
                }
                else
                {
                    cs[i] = ssNum[sourceString[i] - 48][0];
                }
            }

            return new String(cs, 0, i);
        }

        /// <summary>
        /// Collects the number after a condition operator: digits, '.' and '-' up to the first ']'
        /// or character 65341, plus characters 65294 and 65296 to 65305; everything else is
        /// skipped. Example: "-5.5]0.0" gives "-5.5"; empty input gives null.
        /// </summary>
        private static string GetDoubleString(string sourceString)
        {
            if (string.IsNullOrEmpty(sourceString))
            {
                return null;
            }

            int ln = sourceString.Length;
            char[] wd = new char[ln];
            int j = 0;
            for (int i = 0; i < ln; i++)
            {
                if (sourceString[i] == ']' || sourceString[i] == (char)65341)
                {
                    break;
                }
                else if (sourceString[i] <= '9' && sourceString[i] >= '0' || sourceString[i] == '.' || sourceString[i] == '-')
                {
                    wd[j++] = sourceString[i];
                }
                else if (sourceString[i] <= (char)65305 && sourceString[i] >= (char)65296 || sourceString[i] == (char)65294)
                {
                    wd[j++] = sourceString[i];
                }
            }
            return new String(wd, 0, j);
        }

    }
}

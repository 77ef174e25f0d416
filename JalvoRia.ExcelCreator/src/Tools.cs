/*
 * Shared helpers for colours, rounding, integer parsing and number format analysis; the only state
 * is the read-only 64-entry palette. Colours move between 0xRRGGBB and COLORREF 0xBBGGRR by
 * swapping the red and blue bytes, and GetDefaultPaletteRGB reads the palette through that swap.
 * Round9 and Round5 divide first and then round up or to the nearest integer. GetDataType scans
 * the first section of a format and classifies it as date, time or text, or else keeps the
 * caller's type.
 */
namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 色・数値・表示形式の共通処理
    /// </summary>
    public static class Tools
    {
        /// <summary>
        /// 既定のパレット（インデックス 0～63、0xRRGGBB）
        /// </summary>
        static readonly int[] defaultPalette = {
            0x000000, 0xFFFFFF, 0xFF0000, 0x00FF00, 0x0000FF, 0xFFFF00, 0xFF00FF, 0x00FFFF,
            0x000000, 0xFFFFFF, 0xFF0000, 0x00FF00, 0x0000FF, 0xFFFF00, 0xFF00FF, 0x00FFFF,
            0x800000, 0x008000, 0x000080, 0x808000, 0x800080, 0x008080, 0xC0C0C0, 0x808080,
            0x9999FF, 0x993366, 0xFFFFCC, 0xCCFFFF, 0x660066, 0xFF8080, 0x0066CC, 0xCCCCFF,
            0x000080, 0xFF00FF, 0xFFFF00, 0x00FFFF, 0x800080, 0x800000, 0x008080, 0x0000FF,
            0x00CCFF, 0xCCFFFF, 0xCCFFCC, 0xFFFF99, 0x99CCFF, 0xFF99CC, 0xCC99FF, 0xFFCC99,
            0x3366FF, 0x33CCCC, 0x99CC00, 0xFFCC00, 0xFF9900, 0xFF6600, 0x666699, 0x969696,
            0x003366, 0x339966, 0x003300, 0x333300, 0x993300, 0x993366, 0x333399, 0x333333,
        };

        /// <summary>
        /// R,G,B から COLORREF（0x00BBGGRR）を作る
        /// </summary>
        public static uint RGB(byte r, byte g, byte b)
        {
            // Red stays in the low byte and blue moves to bits 16-23, so RGB(0x12, 0x34, 0x56)
            // gives 0x563412.
            return (uint)(r | (g << 8) | (b << 16));
        }

        /// <summary>
        /// 0xRRGGBB と COLORREF（0xBBGGRR）を相互に変換する（R と B を入れ替える）
        /// </summary>
        public static int GetColorRGB(int color)
        {
            // Only the low 24 bits survive, and for such values applying the swap twice returns
            // the input; for example, 0x112233 becomes 0x332211.
            return ((color & 0xFF) << 16) | (color & 0xFF00) | ((color >> 16) & 0xFF);
        }

        /// <summary>
        /// 既定のパレットの色（COLORREF）
        /// </summary>
        /// <param name="index">パレット番号（0～63）</param>
        public static uint GetDefaultPaletteRGB(int index)
        {
            // An index outside 0 to 63 throws IndexOutOfRangeException from the array access.
            return (uint)GetColorRGB(defaultPalette[index]);
        }

        /// <summary>
        /// value / divisor の小数部を切り上げる
        /// </summary>
        public static int Round9(double value, double divisor)
        {
            // Ceiling rounds toward positive infinity: 10 / 4 = 2.5 gives 3, but -10 / 4 = -2.5
            // gives -2.
            return (int)System.Math.Ceiling(value / divisor);
        }

        /// <summary>
        /// value / divisor を四捨五入する（0.5 は 0 から遠い方へ）
        /// </summary>
        public static int Round5(double value, double divisor)
        {
            // Halves round away from zero, so 2.5 gives 3 and -2.5 gives -3, where the default
            // banker's rounding would give 2 and -2.
            return (int)System.Math.Round(value / divisor, System.MidpointRounding.AwayFromZero);
        }

        /// <summary>
        /// 文字列の先頭の整数を返す（C の _wtoi と同じく、数字でない文字で終わり、数字がなければ 0）
        /// </summary>
        public static int wtoi(string s)
        {
            int i = 0;
            while (i < s.Length && char.IsWhiteSpace(s[i]))
            {
                i++;
            }
            bool minus = false;
            if (i < s.Length && (s[i] == '+' || s[i] == '-'))
            {
                minus = s[i] == '-';
                i++;
            }
            int n = 0;
            // Parsing stops at the first non-digit: " -42abc" gives -42, "+-5" gives 0, and "abc"
            // gives 0.
            for (; i < s.Length && s[i] >= '0' && s[i] <= '9'; i++)
            {
                n = n * 10 + (s[i] - '0');
            }
            return minus ? -n : n;
        }

        /// <summary>
        /// 表示形式（最初のセクション）からセルのデータタイプを決める
        /// </summary>
        /// <param name="format">表示形式</param>
        /// <param name="dataType">セルの値の種類（0:値なし 1:数値 5:エラー）</param>
        /// <returns>日付・時刻の書式なら 2:日付 3:時刻、'@' なら 0、それ以外は dataType</returns>
        public static int GetDataType(string format, int dataType)
        {
            // Removing General first keeps its letters e and a from counting as date codes; the
            // match is case-sensitive.
            string s = format.Replace("General", "");
            bool date = false;
            bool time = false;
            bool month = false;
            // Scanning stops at the first ';', so codes in the negative or zero section are
            // ignored.
            for (int i = 0; i < s.Length; i++)
            {
                char c = char.ToLower(s[i]);
                if (c == ';')
                {
                    break;
                }
                switch (c)
                {
                    case '@':
                        return 0;
                    case '"':
                        // A quoted literal such as "day" adds no codes; an unclosed quote skips to
                        // the end of the string.
                        i = s.IndexOf('"', i + 1);
                        if (i < 0)
                        {
                            i = s.Length;
                        }
                        break;
                    case '\\':
                    case '_':
                    case '*':
                        // Escape, padding and fill marks consume the next character, so \d or _y
                        // adds no code.
                        i++;
                        break;
                    case '[':
                        // [h] [mm] [ss] は経過時間、それ以外（[Red] [$-411] 等）は読み飛ばす
                        int end = s.IndexOf(']', i);
                        // An unclosed bracket runs to the end of the string.
                        if (end < 0)
                        {
                            end = s.Length;
                        }
                        string tag = s.Substring(i + 1, end - i - 1).ToLower();
                        // Only a tag made of one repeated letter counts: [h], [mm] and [ss] set
                        // time, while [hm] or [Red] do not.
                        if (tag.Length > 0 && "hms".IndexOf(tag[0]) >= 0 && tag.Trim(tag[0]).Length == 0)
                        {
                            time = true;
                        }
                        i = end;
                        break;
                    case 'a':
                        // AM/PM、A/P は時刻、aaa（曜日）は日付
                        if (string.Compare(s, i, "AM/PM", 0, 5, true) == 0)
                        {
                            time = true;
                            // Skipping four more characters, plus the loop step, passes over AM/PM
                            // so that its M is not taken as a month.
                            i += 4;
                        }
                        else if (string.Compare(s, i, "A/P", 0, 3, true) == 0)
                        {
                            time = true;
                            i += 2;
                        }
                        else
                        {
                            // Any other a, as in aaa, counts as a date code.
                            date = true;
                        }
                        break;
                    case 'e':
                        // E+ E- は指数
                        if (i + 1 < s.Length && (s[i + 1] == '+' || s[i + 1] == '-'))
                        {
                            // In 0.00E+00 the sign is skipped and no date is set; an e without a
                            // following sign counts as a date code.
                            i++;
                        }
                        else
                        {
                            date = true;
                        }
                        break;
                    case 'y':
                    case 'd':
                    case 'g':
                        date = true;
                        break;
                    case 'h':
                    case 's':
                        time = true;
                        break;
                    case 'm':
                        month = true;
                        break;
                }
            }
            // m は時・秒と一緒なら分、そうでなければ月
            if (date || (month && !time))
            {
                return 2;
            }
            if (time)
            {
                return 3;
            }
            return dataType;
        }
    }
}

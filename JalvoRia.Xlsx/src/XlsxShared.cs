/*
 * Static helpers for converting between Excel 2007 A1 references and zero-based coordinates,
 * checking and quoting sheet names, escaping control characters in the _xHHHH_ form, and rewriting
 * part paths. A1toXY is the core parser. A1toXYW splits a range at ':' and calls it for each side,
 * and CheckSheetName and IsValidSingleAddress use it to detect text that would read as a cell
 * address. Cells.SetXY and GetColumnStr go the other way, and SetRefAddress normalizes a rectangle
 * with Excel2007AreaCheck before formatting it through Cells. The int relative flags share one
 * encoding: bit 2 set means the column has no '$', and bit 1 set means the row has none.
 */
using System.Text;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// ExcelWorkCreator共通定義部分。
    /// </summary>
    internal static class XlsxShared
    {
        #region 内部定義

        internal const int XLSX_MAX_BREAK = 1024;
        internal const int TX_DEFAULT_TINS = 13; // 上余白のデフォルト値。
        internal const int TX_DEFAULT_BINS = 13; // 下余白のデフォルト値。
        internal const int TX_DEFAULT_LINS = 25; // 左余白のデフォルト値。
        internal const int TX_DEFAULT_RINS = 25; // 右余白のデフォルト値。
        // ヘッダ／フッタ設定
        internal const int DEF_HEADERFOOTER_MODE_NOMAL = 0; // ヘッダフッター処理モード
        internal const int DEF_HEADERFOOTER_MODE_ODDEVEN = 1;  // ヘッダフッター処理モード
        internal const int DEF_HEADERFOOTER_MODE_FIRSTPAGE = 2;  // ヘッダフッタ処理モード

        internal const int DEF_HEADERFOOTER_MODE_ALL = 3;  // ヘッダフッタ処理モード

        internal const int DEF_HEADERFOOTER_DEF_NOMAL = 0;  // ヘッダフッター処理
        internal const int DEF_HEADERFOOTER_DEF_EVEN = 1;  // ヘッダフッター処理
        internal const int DEF_HEADERFOOTER_DEF_FIRST = 2;  // ヘッダフッタ処理

        /// <summary>
        /// エクセル2007、最大列番号。
        /// </summary>
        internal const int XLSX_MAX_COLUMN = 16383;

        /// <summary>
        /// エクセル2007、最大行番号。
        /// </summary>
        internal const int XLSX_MAX_ROW = 1048575;

        /// <summary>
        /// This is the length of the longest text Cells.SetXY can build, "$XFD$1048576".
        /// IsValidSingleAddress rejects longer tokens, and buffers are sized one larger than this.
        /// </summary>
        internal const int XLSX_MAX_A1STRINGLENGTH = 12;
        internal const int XLSX_MAX_AWS_STRLEN = 25;
        /// <summary>
        /// CheckSheetName refuses names longer than this.
        /// </summary>
        internal const int XLSX_MAX_SHEETNAME_LEN = 31;

        private const int INT32_HIGHVALUE = 0x7fffffff;
        private const int INT32_LOWVALUE = -INT32_HIGHVALUE - 1;

        #endregion

        #region XLSX用関数。

        /// <summary>エクセル２００７、A1文字列を、ｘｙに分割する。</summary>
        /// <param name="A1String">A1文字列。</param>
        /// <param name="sx">座標値を返却する。</param>
        /// <param name="sy">座標値を返却する。</param>
        /// <param name="relativFlg">相対フラグを返却する。</param>
        /// <returns>変換に成功すれば、true。</returns>
        internal static bool A1toXY(string  A1String, ref int  sx, ref int  sy, ref int  relativFlg)
        {
            if (A1String == null)
            {
                return false;
            }

            // relativFlg starts at 3 (both parts relative). A '$' before the column clears bit 2
            // and one before the row clears bit 1, so "$B$3" ends with 0 and "B$3" ends with 2.
            relativFlg = 3;
            sx = sy = 0;

            bool hasDollarPrefix = false;
            bool hasAlphaChar = false;
            bool hasDigitChar = false;

            char  c;
            int position = 0;

            if (A1String.Length == 0)
            {
                return false;
            }

            if (A1String[position] == '$')
            {
                position++;
                relativFlg = relativFlg ^ 2;
                hasDollarPrefix = true;
            }

            int  endindex = A1String.Length;

            /////////////////////////////////
            // 列の解析
            ////////////////////////////////
            if (position >= endindex)
            {
                return false;
            }
            c = A1String[position];

            // Letters accumulate as a base-26 number with A=1, so "AB" gives 1*26+2=28, later
            // lowered to zero-based 27. Lowercase is folded to uppercase. Any other character at
            // or above 'A' fails the parse, while digits and '$' end the loop.
            while (position < endindex && (c = A1String[position]) >= 'A')
            {
                if (c >= 'a' && c <= 'z')
                {
                    c = (char)(c - 0x20);
                }
                if (c < 'A' || c > 'Z')
                {
                    return false;
                }
                c = (char)(c - 0x40);

                sx = sx * ('Z' - 'A' + 1);
                sx = sx + c;
				hasAlphaChar = true;

                position++;
            }

            // 少なくとも列は存在。
            if (hasAlphaChar)
            {
                // Letters alone, ending the string or followed by ':', form a column-only
                // reference whose sy becomes -1; for example, "AB" yields sx=27, sy=-1.
                if (position == endindex || A1String[position] == ':')
                {
                    sx = sx - 1;
                    sy = sy - 1;

                    if (sx >= 0 && sx <= XLSX_MAX_COLUMN)
                    {
                        return true;
                    }
                }
            }

            // 列が文字列にあったが、処理しなかった為、これはまだ列の番号。
            if (hasDollarPrefix && !hasAlphaChar)
            {
                // A leading '$' with no letters belongs to the row, as in "$5". The position and
                // the column bit are undone so the '$' is read again below as a row marker.
                position--;
                relativFlg = relativFlg ^ 2;
            }

            if (position >= endindex)
            {
                return false;
            }

            if (A1String[position] == '$')
            {
                position++;
                relativFlg = relativFlg ^ 1;
            }

            if (position >= endindex)
            {
                return false;
            }

            // A row must start with 1 to 9, so "A0" and "A01" are rejected.
            if (A1String[position] < '1' || A1String[position] > '9')
            {
                return false;
            }

            hasDigitChar = true;

            // With a single digit the scan below never runs, so c is set to '\0' to let the switch
            // accept it.
            if (position + 1 >= endindex)
            {
                c = '\0';
            }

            int index = 1;
            for (; index + position < endindex; index++)
            {
                c = A1String[position + index];
                if (c < '0' || c > '9')
                {
                    break;
                }
            }

            // After the digits only the end of the string, a '\0' or a ':' may follow. "A1:B2"
            // passes here and leaves the part after ':' to the caller, while "A1x" fails.
            switch (c)
	        {
                case '\0':
                case ':':
                    break;

		        default:
                    if (index + position != endindex)
                    {
                        return false;
                    }
                    break;
	        }

            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            for (index = position; index < endindex; index++)
            {
                c = A1String[index];
                if (c < '0' || c > '9')
                {
                    break;
                }
                sb.Append(c);
            }

            // int.TryParse fails on a row too large for int. Smaller rows that are still out of
            // range are caught by the XLSX_MAX_ROW check below.
            if (!int.TryParse(sb.ToString(), out sy))
            {
                return false;
            }

            // Both values become zero-based. With no letters sx ends at -1, giving a row-only
            // reference: "5" yields sx=-1, sy=4.
            sx = sx - 1;
            sy = sy - 1;

            if (hasAlphaChar)
            {
                if (sx < 0 || sx > XLSX_MAX_COLUMN)
                {
                    return false;
                }
            }
            if (hasDigitChar)
            {
                if (sy < 0 || sy > XLSX_MAX_ROW)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// A1文字列から、x,y,ex,eyの値を取得する。
        /// </summary>
        /// <param name="A1String">A1文字列</param>
        /// <param name="sx">座標値を返却する。</param>
        /// <param name="sy">座標値を返却する。</param>
        /// <param name="ex">座標値を返却する。</param>
        /// <param name="ey">座標値を返却する。</param>
        /// <param name="sRelativFlg">相対フラグを返却する。</param>
        /// <param name="eRelativFlg">相対フラグを返却する。</param>
        /// <returns>取得に成功すれば、true.</returns>
        internal static bool A1toXYW(string  A1String, ref int  sx, ref int  sy, ref int  ex, ref int  ey, ref int  sRelativFlg, ref int eRelativFlg)
        {
            if (A1String == null)
            {
                return false;
            }

            // ':'検索 
            int CollonPos = A1String.IndexOf(':');

            bool ok;

            if (CollonPos < 0)
            {
                // 単一セル
                ok = A1toXY(A1String, ref sx, ref  sy, ref  sRelativFlg);
                if (!ok)
                {
                    return false;
                }

                // A single cell is returned as a range with equal start and end, and eRelativFlg
                // is left as passed in.
                ex = sx;
                ey = sy;

                return true;
            }

            // The first call stops at the ':' by itself, so the whole string can be passed, and
            // the end part is parsed separately. "A1:C4" gives 0,0 to 2,3, and "A:C" gives 0,-1 to
            // 2,-1.
            string E1String = A1String.Substring(CollonPos + 1);
            ok = A1toXY(A1String, ref sx, ref sy, ref sRelativFlg);
            if (ok)
            {
                ok = A1toXY(E1String, ref ex, ref ey, ref  eRelativFlg);
            }

            return ok;
        }

        /// <summary>16進を１０進へ。</summary>
        internal static uint hexToUint(string hex)
        {
            uint v;
            try
            {
                // Any parse failure, including null or empty text, yields 0, so 0 covers both "00"
                // and bad text; the escaping routines below test for "00" themselves.
                v = uint.Parse(hex, System.Globalization.NumberStyles.HexNumber);
            }
            catch
            {
                return 0;
            }
            return v;
        }
        /// <summary>
        /// Bug9738対応 0を起点としたX座標値から列名称を作成する。
        /// </summary>
        /// <param name="x">X座標値。</param>
        /// <param name="relativFlg">列参照形式フラグ、false(絶対)/true(相対)</param>
        /// <returns>A、B、AA、ZZ、など。</returns>
        internal static string GetColumnStr(int x, bool relativFlg)
        {
            // Outside 0..XLSX_MAX_COLUMN the result is empty.
            if (x > XLSX_MAX_COLUMN || x < 0)
            {
                return "";
            }

            const int FIRST_WORD = (int)'A';
            const int WORD_SET_COUNT = 26;
            // The buffer holds an optional '$' plus at most three letters.
            char[] wordSets = new char[5];
            int count = 0;

            if (!relativFlg)
            {
                wordSets[count++] = (char)'$';
            }
            // Indexes from 702 (26*26+26) upward need three letters, and 26 to 701 need two. For
            // example, 27 gives "AB", 702 gives "AAA" and 16383 gives "XFD". Cells.SetXY uses the
            // same arithmetic.
            if (x >= (WORD_SET_COUNT * WORD_SET_COUNT + WORD_SET_COUNT))
            {
                wordSets[count++] = (char)(FIRST_WORD + (x - (WORD_SET_COUNT * WORD_SET_COUNT + WORD_SET_COUNT)) / (WORD_SET_COUNT * WORD_SET_COUNT));
            }
            if (x >= WORD_SET_COUNT)
            {
                wordSets[count++] = (char)(FIRST_WORD + (x / WORD_SET_COUNT - 1) % WORD_SET_COUNT);
            }
            wordSets[count++] = (char)(FIRST_WORD + x % WORD_SET_COUNT);

            return new string(wordSets, 0, count);
        }
        /// <summary>指定文字が含まれているかをチェックする。</summary>
        internal static bool CheckSubChars(string s, string subChars)
        {
            // Returns true as soon as any character of subChars occurs in s; an empty subChars
            // gives false.
            foreach (char c in subChars)
            {
                if (s.IndexOf(c) >= 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>孫リレーション用ターゲットファイル名。</summary>
        internal static string ChangeTargetFileName(string fileName, int serialNo)
        {
            fileName.Substring(0, fileName.IndexOf(':') + 1);

            string dirPath;
            dirPath = System.IO.Path.GetDirectoryName(fileName);
            // A "..\" segment from GetDirectoryName is rewritten as "../", so the parent step uses
            // '/'.
            if (dirPath.Contains("..\\"))
            {
                dirPath = dirPath.Replace("..\\", "../");
            }

            string name = System.IO.Path.GetFileNameWithoutExtension(fileName);
            string ext = System.IO.Path.GetExtension(fileName);
            int nameLength = name.Length;
            int nameNo = 0;
            int lastNumLoc = nameLength;
            // lastNumLoc ends at the last non-digit in the name, or stays at nameLength when the
            // name is empty or all digits.
            for (int i = 0; i < nameLength; i++)
            {
                if (name[i] < '0' || name[i] > '9')
                {
                    lastNumLoc = i;
                }
            }
            // Trailing digits are cut off, so "drawing3" becomes "drawing". A name without
            // trailing digits, or one made only of digits, keeps its full text.
            if (nameLength != lastNumLoc)
            {
                string lastNameNum;
                lastNameNum = name.Substring(lastNumLoc + 1);
                int.TryParse(lastNameNum, out nameNo);
                name = name.Substring(0, lastNumLoc + 1);
            }

            // A positive serial number goes before the extension, so "drawing3.xml" with 5 gives
            // "dir/drawing5.xml". Otherwise the stripped name is returned without its extension.
            if (serialNo > 0)
            {
                return string.Format("{0}/{1}{2}{3}", dirPath, name, serialNo, ext);
            }
            else
            {
                return string.Format("{0}/{1}", dirPath, name);
            }
        }

        // Excel 以外のファイルで　Excel2007 でシート名に使われている文字の不正チェック。
        internal static int CheckSheetName(string sName)
        {
            // Returns 0 when the name cannot be used, 2 when it is usable only inside quotes, and
            // 1 when it can be written as is. GetSheetNameString acts on these codes.
            if (sName == null)
            {
                return 0;
            }

            // 定義文字列チェック。
            int length = sName.Length;

            if (length > XLSX_MAX_SHEETNAME_LEN || length <= 0)
            {
                return 0;
            }
            // The buffer is one longer than the longest allowed name, so the copied name is always
            // followed by at least one '\0'. That '\0' ends the R/C digit scan below and the row
            // digits in A1toXY.
            char[] szTmp = new char[XLSX_MAX_SHEETNAME_LEN + 1];

            sName.CopyTo(0, szTmp, 0, length);

            // 全角英数記号は半角に変換
            for (int i = 0; i < length; i++)
            {
                // Characters in U+FF00 to U+FFFF become their low byte plus 0x20, turning
                // full-width forms into ASCII (U+FF1A to ':', U+FF01 to '!'), so the checks below
                // catch them too.
                if ((szTmp[i] & 0xff00) == 0xff00)
                {
                    szTmp[i] = (char)((szTmp[i] & 0xff) + 0x20);
                }
            }

            // Characters Excel forbids in sheet names make the name unusable. These 0 results come
            // before the quoting checks, so a forbidden name never returns 2.
            if (CheckSubChars(new string(szTmp), ":\\/?*[]"))
            {
                return 0;
            }

            // シングルクォートチェック。
            if (szTmp[0] == '\'' || szTmp[length - 1] == '\'')
            {
                return 0;
            }

            // シングルクォートチェック2
            if (szTmp[0] == 0x2019 || szTmp[length - 1] == 0x2019)
            {
                // A right single quotation mark (U+2019) at either end is refused in the same way
                // as an apostrophe.
                return 0;
            }

            //数字で始まる。
            if (szTmp[0] >= '0' && szTmp[0] <= '9')
            {
                // A leading digit, as in "1st", means the name must be quoted.
                return 2;
            }

            if (CheckSubChars(new string(szTmp), " !\"#$%&'()+,-.;<=>@^`{|}~"))
            {
                return 2;
            }
            //全角スペース
            if (CheckSubChars(new string(szTmp), "　"))
            {
                return 2;
            }

            char ch = char.ToUpper(szTmp[0]);

            // 受け取ったワークシート名が、'R一連番号'または'C一連番号'かチェック。
            if (ch == 'R' || ch == 'C')
            {
                // A name of R or C followed by a row number up to 0x100000 (1048576) or a column
                // number up to 0x4000 (16384) reads as an R1C1 reference and must be quoted. Only
                // the leading digits are read, so "R10" and "R10x" both return 2. A bare "R" fails
                // TryParse and falls through.
                int i = 1;
                int iVal;
                string strVal = "";

                while (szTmp[i] >= '0' && szTmp[i] <= '9')
                {
                    strVal += szTmp[i++];
                }

                bool ok = int.TryParse(strVal, out iVal);
                if (ok && ch == 'R' && iVal > 0 && iVal <= 0x100000)
                {
                    return 2;
                }
                if (ok && ch == 'C' && iVal > 0 && iVal <= 0x4000)
                {
                    return 2;
                }
            }

            int sx = 0, sy = 0, rFlg = 0;
            // A name that parses as a cell address must be quoted, so "AB1" returns 2. "XFE1"
            // gives column 16384, past the limit, so it fails the parse and returns 1.
            bool bRet = A1toXY(new string(szTmp), ref sx, ref sy, ref rFlg);

            // 受け取ったワークシート名が、A1形式であるかチェック。
            if (bRet && sy >= 0)
            {
                return 2;
            }

            // それ以外OK
            return 1;
        }

        // シート名を生成するとき、' 等を付加するため、それを行う。
        internal static string GetSheetNameString(string sName)
        {
            int ret = CheckSheetName(sName);
            if (ret == 0)
            {
                return "";
            }
            if (ret == 1)
            {
                return sName;
            }


            // The worst case doubles every character and adds two wrapping quotes, hence 2n+2. "my
            // sheet" becomes "'my sheet'" and "a'b" becomes "'a''b'". The original name is used,
            // not its half-width form.
            char[] work = new char[sName.Length * 2 + 2];
            const int Quote = (int)'\'';
            const int Quote2 = 0x2019;
            int p = 0;

            work[p++] = (char)Quote;
            foreach (char chr in sName)
            {
                work[p++] = chr;
                if (chr == Quote || chr == Quote2)
                {
                    work[p++] = chr;
                }
            }
            work[p++] = (char)Quote;

            return new string(work, 0, p);
        }

        //============================================================
        // CreatorVersion2.00（２進化）対応：制御文字列化
        // CreatorVersion5.00（５進化）対応：重複可能な制御文字列化
        //============================================================
        internal static string GetControlString(string s)
        {
            StringBuilder cnvtStr = new StringBuilder();
            int ccnt = 0, pcnt = 0;

            // ccnt and pcnt move together here, one character per pass.
            for (; ccnt < s.Length; ccnt++, pcnt++)
            {
                // ２進化の制御文字列化
                if (s[pcnt] >= 0x00 && s[pcnt] <= 0x1f
                    && s[pcnt] != 0x9 && s[pcnt] != 0xa)
                {
                    // Control characters other than tab and line feed become "_x00hh_" in
                    // lowercase hex, so carriage return (0x0D) becomes "_x000d_".
                    cnvtStr.Append(string.Format("_x00{0:x2}_", (int)s[pcnt]));
                    continue;
                }

                // ５進化の重複可能な制御文字列化
                if (pcnt + 0x6 < s.Length
                    && s[pcnt] == '_'
                    && s[pcnt + 1] == 'x'
                    && s[pcnt + 6] == '_'
                )
                {
                    // Text that already looks like "_xHHHH_" with both hex pairs valid (nonzero,
                    // or exactly "00") has its '_' written as "_x005F_". This lets it survive
                    // decoding literally, and the rest, "xHHHH_", is copied on later passes. For
                    // example, "_x0041_" becomes "_x005F_x0041_". Any other '_' is kept as is.
                    char[] tocode = new char[2];
                    tocode[0] = s[pcnt + 2];
                    tocode[1] = s[pcnt + 3];
                    if (tocode[0] == '0' && tocode[1] == '0'
                        || hexToUint(new string(tocode)) != 0)
                    {
                        tocode[0] = s[pcnt + 4];
                        tocode[1] = s[pcnt + 5];
                        if (tocode[0] == '0' && tocode[1] == '0'
                            || hexToUint(new string(tocode)) != 0)
                        {
                            cnvtStr.Append("_x005F_");
                            continue;
                        }
                    }
                    cnvtStr.Append(s[pcnt]);
                    continue;
                }

                cnvtStr.Append(s[pcnt]);
            }

            return cnvtStr.ToString();
        }

        internal static string SetControlString(string s)
        {
            StringBuilder cnvtStr = new StringBuilder();
            int ccnt = 0, pcnt = 0;

            for (; ccnt < s.Length; ccnt++, pcnt++)
            {
                // pcnt can jump ahead by six while ccnt moves by one, so this stop on pcnt, not
                // the loop bound, ends the scan.
                if (pcnt >= s.Length)
                {
                    break;
                }

                // 重複可能な制御文字列
                if (pcnt + 0x6 < s.Length
                    && s[pcnt] == '_'
                    && s[pcnt + 1] == 'x'
                    && s[pcnt + 6] == '_'
                    )
                {
                    char[] tocode = new char[2];
                    tocode[0] = s[pcnt + 2];
                    tocode[1] = s[pcnt + 3];
                    // If neither character of the first pair is '0' and the pair does not parse as
                    // nonzero hex, the '_' is treated as plain text.
                    if (tocode[0] != '0' && tocode[1] != '0'
                        && hexToUint(new string(tocode)) == 0)
                    {
                        cnvtStr.Append(s[pcnt]);
                        continue;
                    }
                    tocode[0] = s[pcnt + 4];
                    tocode[1] = s[pcnt + 5];
                    // Only the last two hex digits form the character, and an invalid pair other
                    // than "00" leaves the '_' as text. "_x000d_" gives a carriage return, and
                    // "_x005F_x0041_" gives "_x0041_", reversing GetControlString.
                    uint c = hexToUint(new string(tocode));
                    if (c == 0 && (tocode[0] != '0' || tocode[1] != '0'))
                    {
                        cnvtStr.Append(s[pcnt]);
                        continue;
                    }
                    cnvtStr.Append((char)c);
                    // Together with the loop increment, this moves past all seven characters of
                    // the escape.
                    pcnt += 6;
                    continue;
                }

                cnvtStr.Append(s[pcnt]);
            }

            return cnvtStr.ToString();
        }

        /// <summary>ターゲットフィール名を、ルートパスに変換する。。</summary>
        /// <param name="relativeFileName">相対パス。</param>
        /// <param name="appendSlash">スラッシュ付きかどうか。</param>
        internal static string RootPathConvert(string relativeFileName, bool appendSlash)
        {
            // Without "xl/" the first three characters are dropped, as for "../media/image1.png",
            // and the rest is placed under "xl/" or "/xl/".
            if (!relativeFileName.Contains("xl/"))
            {
                string pathName = relativeFileName.Substring(3);

                if(!appendSlash)
                    return "xl/" + pathName;
                else
                    return "/xl/" + pathName;

            }

            // "xl/worksheets/sheet1.xml" gains a leading slash when appendSlash is set, and
            // "/xl/worksheets/sheet1.xml" loses it when appendSlash is not set. Other paths
            // already under xl come back unchanged.
            if (appendSlash)
            {
                if (!relativeFileName.Contains("/xl/"))
                    return "/xl/" + relativeFileName.Substring(3);
                else
                    return relativeFileName;
            }
            else
            {
                if (!relativeFileName.Contains("/xl/"))
                    return relativeFileName;
                else
                    return "xl/" + relativeFileName.Substring(4);
            }
        }

        /// <summary>
        /// エクセル2007で、有効なA1アドレスが指定されているかをチェックする。
        /// </summary>
        internal static bool IsValidSingleAddress(string  funcString, int len, int preChar, int nextChar, ref int  sx, ref int  sy, ref int  relativFlg)
        {
            // len is the caller's token length, and a token longer than the longest A1 text cannot
            // be an address.
            if (len > XLSX_MAX_A1STRINGLENGTH)
            {
                return false;
            }

            // フォーミュラー名だと思われる文字の直後に Excel-ファンクション または シート名称 区切り文字が検出された場合処理しない。
            if ((char)nextChar == '(' || (char)nextChar == '!' || (char)preChar == '!')
            {
                return false;
            }

            // The token is copied into a '\0'-padded buffer, so a trailing '\0' ends the row
            // digits and is accepted by A1toXY's switch. Letters with no row, such as "AB", never
            // reach an end and fail.
            char[] newbuff = new char[XLSX_MAX_A1STRINGLENGTH + 1];

            funcString.CopyTo(0, newbuff, 0, funcString.Length);

            bool ok = XlsxShared.A1toXY(new string(newbuff), ref sx, ref sy, ref relativFlg);

            if (!ok)    // A1文字列に変換出来ない
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Treats both rectangles as inclusive cell ranges with start no greater than end, and
        /// returns true when they share at least one cell. (0,0)-(2,2) and (2,2)-(5,5) meet at
        /// (2,2), while (3,0)-(5,2) does not touch (0,0)-(2,2).
        /// </summary>
        internal static bool IntersectRect(int sx1, int sy1, int ex1, int ey1, int sx2, int sy2, int ex2, int ey2)
        {
            if ((sy1 >= sy2 && sy1 <= ey2) || (ey1 >= sy2 && ey1 <= ey2))
            {
                if ((sx1 >= sx2 && sx1 <= ex2) || (ex1 >= sx2 && ex1 <= ex2))
                {
                    return true;
                }
            }
            if ((sy2 >= sy1 && sy2 <= ey1) || (ey2 >= sy1 && ey2 <= ey1))
            {
                if ((sx2 >= sx1 && sx2 <= ex1) || (ex2 >= sx1 && ex2 <= ex1))
                {
                    return true;
                }
            }
            if (sx1 <= ex2 && sx2 <= ex1 && sy1 <= ey2 && sy2 <= ey1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Rejects any negative or beyond-limit coordinate, so column-only or row-only forms
        /// holding -1 fail here. Otherwise it swaps values so start is not greater than end,
        /// turning sx=5, ex=2 into 2 and 5.
        /// </summary>
        internal static bool Excel2007AreaCheck(ref int sx, ref int sy, ref int ex, ref int ey)
        {
            if (sx < 0 || sy < 0 || ex < 0 || ey < 0)
            {
                return false;
            }

            if (sx > XLSX_MAX_COLUMN || ex > XLSX_MAX_COLUMN)
            {
                return false;
            }

            if (sy > XLSX_MAX_ROW || ey > XLSX_MAX_ROW)
            {
                return false;
            }

            if (sx > ex)
            {
                int work = sx;
                sx = ex;
                ex = work;
            }

            if (sy > ey)
            {
                int work = sy;
                sy = ey;
                ey = work;
            }

            return true;
        }

        /// <summary>
        /// Builds relative A1 text for the normalized rectangle: 0,0 to 2,3 gives "A1:C4", a single
        /// cell gives just "A1", and out-of-range input gives null.
        /// </summary>
        internal static string SetRefAddress(int sx, int sy, int ex, int ey)
        {
            if (!Excel2007AreaCheck(ref sx, ref sy, ref ex, ref ey))
            {
                return null;
            }

            Cells cells = new Cells(sx, sy);

            Cells ecells = new Cells(ex, ey);

            string refAddress;

            if (sx == ex && sy == ey)
            {
                refAddress = cells.SetXY(sx, sy);
            }
            else
            {
                refAddress = cells.SetXY(sx, sy) + ':' + ecells.SetXY(ex, ey);
            }

            return refAddress;
        }

        #endregion

        private static void Debug_UnknownAttrDisp(string name, string memo)
        {
        }
        private static void Debug_UnknownChildDisp(string name, string memo)
        {
        }

        /// <summary>
        /// Formats zero-based coordinates as A1 text in a reusable buffer and keeps the last result
        /// for GetName.
        /// </summary>
        internal class Cells
        {
            string name;
            char[] cellName = new char[XLSX_MAX_A1STRINGLENGTH + 1];

            public Cells(){}

            public Cells(int  x, int  y)
            {
                SetXY(x, y);
            }

            public Cells(int  x, int  y, int  relativFlg)
            {
                SetXY(x, y, relativFlg);
            }

            internal string SetXY(int x, int y)
            {
                // Flag 3 means no '$' on either part.
                return SetXY(x, y, 3);
            }
            internal string SetXY(int x, int y, int relativFlg)
            {
                int i = 0;

                cellName[0] = '\0';

                // A value of -1 is allowed and omits that part. Out-of-range input returns "" and
                // leaves the stored name unchanged.
                if (x < -1 || x > XLSX_MAX_COLUMN || y < -1 || y > XLSX_MAX_ROW)
                {
                    return "";
                }

                // Column letters use the same arithmetic as GetColumnStr. x=27, y=9 with flag 0
                // gives "$AB$10", and x=-1, y=4 gives "5".
                if (x >= 0)
                {
                    if ((relativFlg & 2) == 0)
                    {
                        cellName[i++] = '$';
                    }

                    if (x >= 702)
                    {
                        cellName[i++] = (char)((x - 702) / 676 + (char)'A');
                    }
                    if (x >= 26)
                    {
                        cellName[i++] = (char)((x / 26 - 1) % 26 + (char)'A');
                    }
                    cellName[i++] = (char)(x % 26 + (char)'A');
                }

                if (y >= 0)
                {
                    if ((relativFlg & 1) == 0)
                    {
                        cellName[i++] = '$';
                    }
                    // Rows are written one-based, so y=9 becomes "10".
                    string chR = (y + 1).ToString();
                    chR.CopyTo(0, cellName, i, chR.Length);
                    i += chR.Length;
                }

                name = new string(cellName, 0, i);

                return name;
            }

            internal string GetName()
            {
                return name;
            }
        }
    }
}

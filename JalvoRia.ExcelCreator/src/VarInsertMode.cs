/*
 * Bits naming places whose variables are skipped on open; they combine by OR, so 0x01 | 0x04 = 5
 * skips formula results and shared strings.
 */
using System;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// ブックを開いたときに登録する変数名（除く場所のビットを立てる）
    /// </summary>
    [Flags]
    public enum VarInsertMode
    {
        All = 0x00,                     // すべて登録する
        InvalidAnswer = 0x01,           // 数式の結果の文字列（t="str"）にある変数は除く
        InvalidTextBox = 0x02,          // テキストボックスにある変数は除く
        InvalidCellText = 0x04,         // セルの文字列（共有文字列）にある変数は除く
    }
}

/*
 * Error codes returned by the library, grouped into property setting, book operation, method and
 * PDF output. Zero means success and eight names share it, so any of them compares equal to any
 * other. All other codes are numbered implicitly upward from cmErrorData = 1, so inserting or
 * reordering a member shifts every later value. Several codes share a meaning but keep distinct
 * numbers, so callers must test the exact member rather than the meaning.
 */
namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// エラー番号（0 は正常終了。同じ意味の別名は同じ値を持つ）
    /// </summary>
    public enum ErrorNo
    {
        // 正常終了
        cmErrorNone = 0,
        /// <summary>
        /// These are aliases of zero: ErrorNo.Ok == ErrorNo.Success is true, and ToString on a zero
        /// value may return any of these names.
        /// </summary>
        NoError = cmErrorNone,
        NOERROR = cmErrorNone,
        None = cmErrorNone,
        Ok = cmErrorNone,
        Success = cmErrorNone,
        SUCCESSFUL = cmErrorNone,
        XLSXERR_OK = cmErrorNone,

        // プロパティ設定時のエラー
        cmErrorData = 1,                    // 設定値が不正
        /// <summary>
        /// Values continue from cmErrorData, so cmErrorStream is 2 and cmErrorStringConvert is 7.
        /// </summary>
        cmErrorStream,                      // シートが選択されていない
        cmErrorCoordinates,                 // セル位置が不正
        cmErrorExtensionCONDITION,          // ストリームモードでは変数名を使えない
        cmErrorManualLineNotDefined,        // 変数名が見つからない
        cmErrorDateDevideZero,              // 値を設定できない
        cmErrorStringConvert,               // 値を変換できない

        // ブック操作のエラー
        XLSXERR_PARAM,                      // 出力ストリームへ書き込めない
        XLSXERR_FILENAME_EMPTY,             // ファイル名がない
        XLSXERR_FILENAME_TOOLONG,           // ファイル名が長すぎる
        XLSXERR_TIMEOUT_BUSY,               // 他の処理が終わらない（タイムアウト）
        XLSXERR_CREATE_ELEMENT,             // ブックを作成／読み込みできない
        XLSXERR_OPEN_FROM_BEGGINIG,         // ブック（テンプレート）を開けない
        XLSXERR_CLOSE_WRITE_STREAM,         // ブックを書き出せない
        XLSXERR_CREATE_SHEET,               // シートが選択されていない
        XLSXERR_WRITE_VAR_NOT_FOUND,        // 変数名が見つからない
        XLSXERR_WRITE_CELL_INVALID,         // セル位置が不正

        // メソッドのエラー
        AlreadyOpened,                      // ブックが既に開かれている
        NotOpened,                          // ブックが開かれていない
        TemplateNotFound,                   // テンプレートがない
        TemporaryFileError,                 // 一時ファイルを作れない
        FileNotFound,                       // ファイルがない
        FileLapping,                        // 印刷マージンを設定できない
        NowBook,                            // 対象ブックがない
        NowSheet,                           // 対象シートがない
        NowPos,                             // セル位置が不正
        /// <summary>
        /// NoSelect (27) and SheetNoInitialize (28) share a meaning with cmErrorStream (2) and
        /// XLSXERR_CREATE_SHEET (15), but all four are separate values.
        /// </summary>
        NoSelect,                           // シートが選択されていない
        SheetNoInitialize,                  // シートが選択されていない
        SheetNotFound,                      // シートが見つからない
        CopySheetError,                     // シートをコピーできない
        ArgumentError,                      // 引数が不正
        InvalidParameter,                   // 値が不正
        PARAMETER,                          // シートが選択されていない（図形）
        OperationFailed,                    // 操作に失敗した
        NotSupported,                       // このストリームモードでは使えない
        /// <summary>
        /// StreamModeError (36) has the same meaning as NotSupported (35) but a different value.
        /// </summary>
        StreamModeError,                    // このストリームモードでは使えない
        VariableModeError,                  // このストリームモードでは変数名を使えない
        VarValue,                           // このストリームモードでは変数名の書式を設定できない
        VarOpen,                            // 変数名が見つからない
        VarNull,                            // 設定できないセル位置
        VarNameNotFound,                    // 変数名が見つからない
        NoPositionVar,                      // 変数名が見つからない
        NoFunctionString,                   // 関数の文字列がない
        OutOfMemory,                        // 値を書き込めない
        ParsePositionError,                 // セル位置を解析できない
        MaxPositionError,                   // 最終位置を取得できない
        NameRangeError,                     // 名前の範囲が不正
        RowOrColumnError,                   // 行／列の位置が不正
        CloseError,                         // 行／列の数が不正
        RowClipError,                       // 行をコピーできない
        RowPasteError,                      // 行を貼り付けられない
        CellMerge,                          // 結合するセル範囲が不正
        DrawError,                          // 図形を作成できない
        ImageNameNotFound,                  // 画像名が見つからない

        // PDF 出力のエラー
        ERROR_INVALID_PATH,                 // 出力ファイル名が不正
        ERROR_CANT_OPEN_FILE,               // 出力ファイルを開けない
        PDFCLOSE,                           // PDF を書き出せない
        SAVE_STOP,                          // 出力を中止した
    }
}

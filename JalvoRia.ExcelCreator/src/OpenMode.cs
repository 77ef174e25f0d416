namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// ブックを開いた方法
    /// </summary>
    public enum OpenMode
    {
        NotOpen = 0,                    // 開いていない
        Create,                         // 新規作成
        Read,                           // 読み込みのみ（閉じても保存しない）
        Edit,                           // 既存ファイルを編集
        TempEdit,                       // テンプレートから作成
    }
}

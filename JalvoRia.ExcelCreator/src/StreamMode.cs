namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// ストリームモード（0 はオフ：シートをすべてメモリーに置く）
    /// </summary>
    public enum StreamMode
    {
        /// <summary>
        /// オン：シートのセルを一時ファイルに置く。変数名・行操作・シートコピー等は使えない。
        /// 以下はいずれも同じモードの別名
        /// </summary>
        On = 1,
        ON_MEMORY_HIBRID = On,
        Speed = On,
        SingleThread = On,
        Necessary = On,
        RandomAccess = On,
        Read = On,
        Write = On,

        /// <summary>
        /// OLE ストリームの読み込み専用／書き込み専用（OleStorage）
        /// </summary>
        ReadOnly = 2,
        WriteOnly = 3,
    }
}

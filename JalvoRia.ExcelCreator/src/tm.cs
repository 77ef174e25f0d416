/*
 * Plain holder for the date and time parts split from a serial value; it has no logic, and a
 * default instance has every field zero.
 */
namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 日付シリアル値を分解した日時（TmFromOleDate が設定する）
    /// </summary>
    internal struct tm
    {
        internal int tm_year;
        internal int tm_mon;
        internal int tm_mday;
        internal int tm_hour;
        internal int tm_min;
        internal int tm_sec;
        internal int tm_millisec;
        internal int tm_wday;
        internal int tm_yday;
    }
}

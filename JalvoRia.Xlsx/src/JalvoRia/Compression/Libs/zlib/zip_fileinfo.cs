namespace JalvoRia.Compression.Libs.zlib
{
	// 日時 (tm_mon は 0-11、tm_year は西暦か1900年からの年数)
	internal struct tm_zip
	{
		internal uint		tm_sec;
		internal uint		tm_min;
		internal uint		tm_hour;
		internal uint		tm_mday;
		internal uint		tm_mon;
		internal uint		tm_year;
	}

	// 追加するファイルの情報
	internal class zip_fileinfo
	{
		internal tm_zip		tmz_date;		// dosDateが0の時に使う日時
		internal uint		dosDate;		// 更新日時 (DOS形式)
	}
}

namespace JalvoRia.Compression.Libs.zlib
{
	// 日時 (tm_mon は 0-11、tm_year は西暦)
	internal struct tm_unz
	{
		internal uint		tm_sec;
		internal uint		tm_min;
		internal uint		tm_hour;
		internal uint		tm_mday;
		internal uint		tm_mon;
		internal uint		tm_year;
	}

	// セントラルディレクトリのファイル情報
	internal class unz_file_info
	{
		internal uint		version;				// 作成バージョン
		internal uint		version_needed;			// 展開に必要なバージョン
		internal uint		flag;					// 汎用フラグ
		internal uint		compression_method;		// 圧縮方式
		internal uint		dosDate;				// 更新日時 (DOS形式)
		internal uint		crc;					// CRC-32
		internal uint		compressed_size;		// 圧縮後サイズ
		internal uint		uncompressed_size;		// 元のサイズ
		internal uint		size_filename;			// ファイル名の長さ
		internal uint		size_file_extra;		// 拡張フィールドの長さ
		internal uint		size_file_comment;		// コメントの長さ
		internal uint		disk_num_start;			// 開始ディスク番号
		internal uint		internal_fa;			// 内部属性
		internal uint		external_fa;			// 外部属性

		internal tm_unz		tmu_date;				// dosDateを展開したもの
	}
}

/*
 * Reads a zip archive. unzOpen finds the end record, loads the whole central directory into memory
 * and sets a cursor on the first entry; unzGoToNextFile moves the cursor forward one entry at a
 * time. unzOpenCurrentFile reads the cursor entry's compressed bytes into memory and, for deflate,
 * wraps them in a DeflateStream. unzReadCurrentFile tracks CRC and byte count, which
 * unzCloseCurrentFile checks. unzClose releases any open entry and the file; every method returns
 * Zlib codes.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace JalvoRia.Compression.Libs.zlib
{
	// minizip形式の zip 読み込み (展開は DeflateStream)
	internal class UnZip
	{
		private FileStream		file;
		private byte []			central;			// セントラルディレクトリ
		private uint			number_entry;
		private uint			size_comment;
		private uint			num_file;			// 現在のファイル番号
		private int				pos_in_central;		// 現在のファイルのcentral内の位置

		// 展開中のファイル
		private Stream			current;
		private uint			crc;
		private uint			read_size;
		private uint			crc_expected;
		private uint			size_expected;

		internal bool unzOpen (
			string		path
		)
		{
			try {
				file	=new FileStream (path, FileMode.Open, FileAccess.Read);

				// セントラルディレクトリの終端を後ろから探す
				int			tail	=(int)Math.Min (file.Length, 0xffff +22);
				byte []		buf		=new byte [tail];
				file.Seek (-tail, SeekOrigin.End);
				ReadFully (file, buf, tail);
				int		end		=tail -22;
				// Scans backward from the last place a full record can start, so the match nearest
				// the end of the file wins.
				while (end >= 0 && BitConverter.ToUInt32 (buf, end) != 0x06054b50)
					end	--;
				// Also reached for files shorter than 22 bytes, where the scan starts below zero.
				if (end < 0) {
					unzClose ();
					return (false);
				}
				// Fields of the end record: entry count at +10, comment length at +20, central
				// directory size at +12 and offset at +16.
				number_entry	=BitConverter.ToUInt16 (buf, end +10);
				size_comment	=BitConverter.ToUInt16 (buf, end +20);
				central			=new byte [BitConverter.ToUInt32 (buf, end +12)];
				file.Seek (BitConverter.ToUInt32 (buf, end +16), SeekOrigin.Begin);
				ReadFully (file, central, central.Length);
			}
			catch {
				unzClose ();
				return (false);
			}
			num_file		=0;
			pos_in_central	=0;
			return (true);
		}

		internal int unzClose (
		)
		{
			// Any open entry is closed first; its CRC result is discarded.
			if (current != null)
				unzCloseCurrentFile ();
			if (file != null)
				file.Dispose ();
			file	=null;
			return (Zlib.Z_OK);
		}

		internal int unzGetGlobalInfo (
			ref unz_global_info		pglobal_info
		)
		{
			if (file == null)
				return (Zlib.Z_ERRNO);
			pglobal_info				=new unz_global_info ();
			pglobal_info.number_entry	=number_entry;
			pglobal_info.size_comment	=size_comment;
			return (Zlib.Z_OK);
		}

		internal int unzGetCurrentFileInfo (
			ref unz_file_info	pfile_info,
			ref string			szFileName,
			uint				fileNameBufferSize,
			byte []				extraField,
			uint				extraFieldBufferSize,
			ref string			szComment,
			uint				commentBufferSize
		)
		{
			if (file == null)
				return (Zlib.Z_ERRNO);
			if (num_file >= number_entry)
				return (Zlib.Z_END_OF_LIST_OF_FILE);
			int		p	=pos_in_central;
			// Each central header has 46 fixed bytes and must start with its signature.
			if (p +46 > central.Length || BitConverter.ToUInt32 (central, p) != 0x02014b50)
				return (Zlib.Z_BADZIPFILE);

			unz_file_info	info	=new unz_file_info ();
			info.version			=BitConverter.ToUInt16 (central, p +4);
			info.version_needed		=BitConverter.ToUInt16 (central, p +6);
			info.flag				=BitConverter.ToUInt16 (central, p +8);
			info.compression_method	=BitConverter.ToUInt16 (central, p +10);
			info.dosDate			=BitConverter.ToUInt32 (central, p +12);
			info.crc				=BitConverter.ToUInt32 (central, p +16);
			info.compressed_size	=BitConverter.ToUInt32 (central, p +20);
			info.uncompressed_size	=BitConverter.ToUInt32 (central, p +24);
			info.size_filename		=BitConverter.ToUInt16 (central, p +28);
			info.size_file_extra	=BitConverter.ToUInt16 (central, p +30);
			info.size_file_comment	=BitConverter.ToUInt16 (central, p +32);
			info.disk_num_start		=BitConverter.ToUInt16 (central, p +34);
			info.internal_fa		=BitConverter.ToUInt16 (central, p +36);
			info.external_fa		=BitConverter.ToUInt32 (central, p +38);

			// The high 16 bits hold day (5 bits), month (4 bits, 1-based, stored here as 0-11) and
			// years since 1980; the low bits hold hour, minute and seconds halved, so a field
			// value of 15 means 30 seconds.
			uint	d	=info.dosDate >> 16;
			info.tmu_date.tm_mday	=d & 0x1f;
			info.tmu_date.tm_mon	=((d >> 5) & 0xf) -1;
			info.tmu_date.tm_year	=((d >> 9) & 0x7f) +1980;
			info.tmu_date.tm_hour	=(info.dosDate & 0xf800) >> 11;
			info.tmu_date.tm_min	=(info.dosDate & 0x7e0) >> 5;
			info.tmu_date.tm_sec	=2 * (info.dosDate & 0x1f);

			p	+=46;
			// The name, extra field and comment must also fit within the loaded directory.
			if (p +info.size_filename +info.size_file_extra +info.size_file_comment > central.Length)
				return (Zlib.Z_BADZIPFILE);
			pfile_info	=info;
			// Names and comments are decoded as UTF-8, cut to the given buffer sizes in bytes; a
			// size of 0 gives an empty string.
			szFileName	=Encoding.UTF8.GetString (central, p, (int)Math.Min (info.size_filename, fileNameBufferSize));
			p	+=(int)info.size_filename;
			if (extraField != null)
				Array.Copy (central, p, extraField, 0, Math.Min (info.size_file_extra, extraFieldBufferSize));
			p	+=(int)info.size_file_extra;
			szComment	=Encoding.UTF8.GetString (central, p, (int)Math.Min (info.size_file_comment, commentBufferSize));
			return (Zlib.Z_OK);
		}

		internal int unzGoToNextFile (
		)
		{
			if (file == null)
				return (Zlib.Z_ERRNO);
			// On the last entry the cursor does not move and end of list is returned. Example:
			// with 3 entries and num_file 2, the call returns Z_END_OF_LIST_OF_FILE.
			if (num_file +1 >= number_entry)
				return (Zlib.Z_END_OF_LIST_OF_FILE);
			int		p	=pos_in_central;
			// The next header begins after the 46 fixed bytes plus the name, extra and comment
			// lengths of this one.
			pos_in_central	=p +46 +BitConverter.ToUInt16 (central, p +28) +BitConverter.ToUInt16 (central, p +30) +BitConverter.ToUInt16 (central, p +32);
			num_file	++;
			return (Zlib.Z_OK);
		}

		internal int unzOpenCurrentFile (
		)
		{
			unz_file_info	info		=null;
			string			name		=null;
			string			comment		=null;
			// Reuses the header parser to validate the entry and get its sizes; zero buffer sizes
			// skip copying the name and comment.
			int				err			=unzGetCurrentFileInfo (ref info, ref name, 0, null, 0, ref comment, 0);
			if (err != Zlib.Z_OK)
				return (err);
			// Only stored (0) and deflated entries can be opened.
			if (info.compression_method != 0 && info.compression_method != Zlib.Z_DEFLATED)
				return (Zlib.Z_BADZIPFILE);
			if (current != null)
				unzCloseCurrentFile ();

			try {
				// ローカルヘッダを読み飛ばす
				byte []		local	=new byte [30];
				// The local header offset sits at +42 of the central header. The local header has
				// its own name and extra lengths (+26, +28), which may differ from the central
				// ones, so those are used to skip to the data.
				file.Seek (BitConverter.ToUInt32 (central, pos_in_central +42), SeekOrigin.Begin);
				ReadFully (file, local, 30);
				if (BitConverter.ToUInt32 (local, 0) != 0x04034b50)
					return (Zlib.Z_BADZIPFILE);
				file.Seek (BitConverter.ToUInt16 (local, 26) +BitConverter.ToUInt16 (local, 28), SeekOrigin.Current);

				// The whole compressed entry is held in memory, so each open entry needs its
				// compressed size in memory.
				byte []		data	=new byte [info.compressed_size];
				ReadFully (file, data, data.Length);
				current	=new MemoryStream (data);
				if (info.compression_method == Zlib.Z_DEFLATED)
					current	=new DeflateStream (current, CompressionMode.Decompress);
			}
			catch {
				return (Zlib.Z_ERRNO);
			}
			// Counters restart for each entry so the CRC check covers only this entry's data.
			crc				=0;
			read_size		=0;
			crc_expected	=info.crc;
			size_expected	=info.uncompressed_size;
			return (Zlib.Z_OK);
		}

		// 読めたバイト数を返す (エラーは負)
		internal int unzReadCurrentFile (
			ref byte []		buf,
			uint			len
		)
		{
			if (current == null)
				return (Zlib.Z_ERRNO);
			int		total	=0;
			try {
				int		n;
				// Loops until len bytes are read or the stream ends, so a shorter return means the
				// entry is exhausted and 0 means nothing is left.
				while (total < len && (n =current.Read (buf, total, (int)len - total)) > 0)
					total	+=n;
			}
			catch {
				return (Zlib.Z_ERRNO);
			}
			crc			=Crc32.crc32 (crc, buf, 0, total);
			read_size	+=(uint)total;
			return (total);
		}

		internal int unzCloseCurrentFile (
		)
		{
			if (current == null)
				return (Zlib.Z_ERRNO);
			current.Dispose ();
			current	=null;
			// The CRC is compared only when exactly the expected number of bytes was read; closing
			// after a partial read returns Z_OK.
			if (read_size == size_expected && crc != crc_expected)
				return (Zlib.Z_CRCERROR);
			return (Zlib.Z_OK);
		}

		private static void ReadFully (
			Stream		s,
			byte []		buf,
			int			len
		)
		{
			int		total	=0;
			while (total < len) {
				int		n	=s.Read (buf, total, len - total);
				// A truncated file throws here; the callers' catch blocks turn this into a failure
				// result.
				if (n <= 0)
					throw new EndOfStreamException ();
				total	+=n;
			}
		}
	}
}

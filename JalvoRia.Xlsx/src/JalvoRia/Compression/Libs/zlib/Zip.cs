/*
 * Writes a new zip archive in one pass. zipOpen creates the file. For each entry,
 * zipOpenNewFileInZip writes a local header with zero CRC and sizes, zipWriteInFileInZip streams
 * data straight to the file or through a DeflateStream, and zipCloseFileInZip seeks back to fill
 * in CRC and sizes and adds a central directory record in memory. zipClose appends those records
 * and the end record. Only one entry is open at a time; opening another first closes the previous
 * one.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace JalvoRia.Compression.Libs.zlib
{
	// minizip形式の zip 書き込み (圧縮は DeflateStream)
	internal class Zip
	{
		private FileStream		file;
		/// <summary>
		/// Central records build up here until zipClose writes them after the last entry's data.
		/// </summary>
		private MemoryStream	central		=new MemoryStream ();	// セントラルディレクトリ
		private int				number_entry;

		// 書き込み中のファイル
		private Stream			deflate;
		private bool			inFile;
		private long			offsetLocal;		// ローカルヘッダの位置
		private long			offsetData;			// データの位置
		private uint			crc;
		private uint			uncompressed_size;
		private int				method;
		private uint			flag;
		private uint			dosDate;
		private byte []			fileName;
		private byte []			extraGlobal;
		private byte []			comment;

		internal bool zipOpen (
			string		pathname,
			int			append			// APPEND_STATUS_CREATE のみ
		)
		{
			try {
				// FileMode.Create replaces any existing file; the append argument is not used.
				file	=new FileStream (pathname, FileMode.Create, FileAccess.ReadWrite);
			}
			catch {
				return (false);
			}
			return (true);
		}

		internal int zipOpenNewFileInZip (
			string			filename,
			zip_fileinfo	zipfi,
			byte []			extrafield_local,
			uint			size_extrafield_local,
			byte []			extrafield_global,
			uint			size_extrafield_global,
			string			comment,
			int				method,
			int				level
		)
		{
			if (file == null || (method != 0 && method != Zlib.Z_DEFLATED))
				return (Zlib.Z_ERRNO);
			// An entry still open is finished first; if that fails, the new entry is not started.
			if (inFile && zipCloseFileInZip () != Zlib.Z_OK)
				return (Zlib.Z_ERRNO);

			this.method		=method;
			fileName		=Encoding.UTF8.GetBytes (filename);
			// Any non-ASCII character makes the UTF-8 byte count exceed the character count, which
			// sets the UTF-8 name bit; an all-ASCII name leaves the flag 0.
			flag			=(fileName.Length != filename.Length ? 0x0800u : 0u);	// UTF-8 のファイル名
			extraGlobal		=new byte [extrafield_global != null ? size_extrafield_global : 0];
			if (extraGlobal.Length > 0)
				Array.Copy (extrafield_global, extraGlobal, extraGlobal.Length);
			this.comment	=Encoding.UTF8.GetBytes (comment != null ? comment : "");
			// An explicit dosDate wins; 0 means it is built from tmz_date.
			dosDate			=zipfi.dosDate != 0 ? zipfi.dosDate : TmzDateToDosDate (zipfi.tmz_date);
			crc				=0;
			uncompressed_size	=0;

			try {
				offsetLocal		=file.Position;
				BinaryWriter	bw	=new BinaryWriter (file);
				bw.Write (0x04034b50u);
				// The version needed is 10 for stored entries and 20 for deflated ones.
				bw.Write ((ushort)(method == 0 ? 10 : 20));
				bw.Write ((ushort)flag);
				bw.Write ((ushort)method);
				bw.Write (dosDate);
				bw.Write (0u);					// crc、サイズはzipCloseFileInZipで書く
				bw.Write (0u);
				bw.Write (0u);
				bw.Write ((ushort)fileName.Length);
				bw.Write ((ushort)(extrafield_local != null ? size_extrafield_local : 0));
				bw.Write (fileName);
				if (extrafield_local != null)
					bw.Write (extrafield_local, 0, (int)size_extrafield_local);
				bw.Flush ();
				// The data starts here; the compressed size is later measured from this position.
				offsetData		=file.Position;
			}
			catch {
				return (Zlib.Z_ERRNO);
			}

			if (method == Zlib.Z_DEFLATED)
				deflate	=new DeflateStream (file, level == 1 ? CompressionLevel.Fastest : CompressionLevel.Optimal, true);
			else
				deflate	=file;
			inFile	=true;
			return (Zlib.Z_OK);
		}

		internal int zipWriteInFileInZip (
			byte []		buf,
			uint		len
		)
		{
			if (!inFile)
				return (Zlib.Z_ERRNO);
			try {
				deflate.Write (buf, 0, (int)len);
			}
			catch {
				return (Zlib.Z_ERRNO);
			}
			// CRC and size are taken over the uncompressed input, as zip requires.
			crc					=Crc32.crc32 (crc, buf, 0, (int)len);
			uncompressed_size	+=len;
			return (Zlib.Z_OK);
		}

		internal int zipCloseFileInZip (
		)
		{
			if (!inFile)
				return (Zlib.Z_ERRNO);
			inFile	=false;
			try {
				// Disposing the DeflateStream writes its final data; stored entries write directly
				// to the file and have nothing to dispose.
				if (deflate != file)
					deflate.Dispose ();
				deflate		=null;
				// Bytes are added only when the DeflateStream wrote nothing at all.
				if (method == Zlib.Z_DEFLATED && file.Position == offsetData)
					file.Write (new byte [] { 3, 0 }, 0, 2);	// 空の場合も最終ブロックが要る
				long	end				=file.Position;
				uint	compressed_size	=(uint)(end - offsetData);

				// ローカルヘッダのcrc、サイズを埋める
				BinaryWriter	bw	=new BinaryWriter (file);
				// The CRC field sits at offset 14 of the local header: 4 bytes of signature, 2
				// each for version, flag and method, then 4 for the date.
				file.Seek (offsetLocal +14, SeekOrigin.Begin);
				bw.Write (crc);
				bw.Write (compressed_size);
				bw.Write (uncompressed_size);
				bw.Flush ();
				// Returns to the end of the data so the next entry follows it.
				file.Seek (end, SeekOrigin.Begin);

				// セントラルディレクトリ
				BinaryWriter	cw	=new BinaryWriter (central);
				cw.Write (0x02014b50u);
				cw.Write ((ushort)20);			// 作成バージョン (MS-DOS)
				cw.Write ((ushort)(method == 0 ? 10 : 20));
				cw.Write ((ushort)flag);
				cw.Write ((ushort)method);
				cw.Write (dosDate);
				cw.Write (crc);
				cw.Write (compressed_size);
				cw.Write (uncompressed_size);
				cw.Write ((ushort)fileName.Length);
				cw.Write ((ushort)extraGlobal.Length);
				cw.Write ((ushort)comment.Length);
				cw.Write ((ushort)0);			// 開始ディスク番号
				cw.Write ((ushort)0);			// 内部属性
				cw.Write (0u);					// 外部属性
				cw.Write ((uint)offsetLocal);
				cw.Write (fileName);
				cw.Write (extraGlobal);
				cw.Write (comment);
				// The entry is counted only after its central record is written without error.
				number_entry	++;
			}
			catch {
				return (Zlib.Z_ERRNO);
			}
			return (Zlib.Z_OK);
		}

		internal int zipClose (
			string		global_comment
		)
		{
			if (file == null)
				return (Zlib.Z_ERRNO);
			int		err		=Zlib.Z_OK;
			// An error from finishing the open entry is kept, but the central directory is still
			// written.
			if (inFile)
				err	=zipCloseFileInZip ();

			try {
				byte []		comment		=Encoding.UTF8.GetBytes (global_comment != null ? global_comment : "");
				long		offsetCentral	=file.Position;
				// The central directory follows the last entry, and its start offset goes into the
				// end record.
				central.WriteTo (file);

				// セントラルディレクトリの終端
				BinaryWriter	bw	=new BinaryWriter (file);
				bw.Write (0x06054b50u);
				// Disk numbers are 0, and the entry count is written twice, for this disk and for
				// the whole archive.
				bw.Write ((ushort)0);
				bw.Write ((ushort)0);
				bw.Write ((ushort)number_entry);
				bw.Write ((ushort)number_entry);
				bw.Write ((uint)central.Length);
				bw.Write ((uint)offsetCentral);
				bw.Write ((ushort)comment.Length);
				bw.Write (comment);
				bw.Flush ();
				file.Close ();
			}
			catch {
				// On failure the file is still released and the error code is returned.
				file.Dispose ();
				err	=Zlib.Z_ERRNO;
			}
			// With file null, later calls return Z_ERRNO.
			file	=null;
			return (err);
		}

		// tm_zip -> DOS日時
		private static uint TmzDateToDosDate (
			tm_zip		ptm
		)
		{
			// A full year from 1980 and a two-digit year from 80 both become years since 1980;
			// smaller values are used as they are.
			uint	year	=ptm.tm_year;
			if (year >= 1980)
				year	-=1980;
			else if (year >= 80)
				year	-=80;
			// tm_mon is 0-based, hence +1; seconds are halved, so 59 seconds is stored as 29.
			return (((ptm.tm_mday + 32 * (ptm.tm_mon +1) + 512 * year) << 16) |
					(ptm.tm_sec / 2 + 32 * ptm.tm_min + 2048 * ptm.tm_hour));
		}
	}
}

/*
 * Wraps an OLE compound file through ole32 calls and COM interfaces, holding one storage and one
 * open stream at a time. OpenStorage or CreateStorage fills storage, and OpenStream then opens a
 * named stream in it and records its size. In ReadOnly mode, LoadMemory copies the whole stream
 * into memory, after which ReadStream, WriteStream and Seek use that copy, and SaveMemory writes
 * it back from offset 0. In other modes those calls go straight to the COM stream. Dispose closes
 * the stream, then the storage, without committing.
 */
using System;
using System.IO;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Ole
{
	internal class OleStorage: IDisposable
	{
		/// <summary>
		/// Passed to Commit on both the storage and the stream; zero requests the default commit
		/// behaviour.
		/// </summary>
		protected const int STGC_DEFAULT = 0;
		/// <summary>
		/// Origin codes for Seek(long, int): the memory path maps them to SeekOrigin, and the COM
		/// path passes them through unchanged.
		/// </summary>
		internal const int STREAM_SEEK_SET = 0;
		internal const int STREAM_SEEK_CUR = 1;
		internal const int STREAM_SEEK_END = 2;
		internal const int STATFLAG_DEFAULT = 0;

		#region StorageMethod
		[DllImport("ole32.dll", EntryPoint="StgIsStorageFile")]
		protected static extern int StgIsStorageFile(
			[MarshalAs(UnmanagedType.LPWStr)] string pwcsName);

		/// <summary>
		/// Returns the HRESULT rather than throwing, so OpenStorage can test it as an int.
		/// </summary>
		[DllImport("ole32.dll", EntryPoint="StgOpenStorage") ]
		protected static extern int StgOpenStorage(
			[MarshalAs(UnmanagedType.LPWStr)]string pwcsName,
			IStorage pstgPriority,
			STGM grfMode,
			IntPtr snbExclude,
			uint reserved,
			out IStorage ppstgOpen);

		[DllImport("ole32.dll", EntryPoint="StgCreateDocfile") ]
		protected static extern int StgCreateDocfile(
			[MarshalAs(UnmanagedType.LPWStr)]string pwcsName,
			STGM grfMode,
			uint reserved,
			out IStorage ppstgOpen);

		/// <summary>
		/// PreserveSig=false turns a failing HRESULT into an exception instead of a return value.
		/// </summary>
		[DllImport("ole32.dll", EntryPoint="WriteClassStg", ExactSpelling=true, PreserveSig=false)]
		protected static extern void WriteClassStg(IStorage pStg, [In, MarshalAs(UnmanagedType.LPStruct)] Guid rclsid);
		#endregion

		#region GuidMethod
		[DllImport("ole32.dll", EntryPoint="CLSIDFromString")]
		protected static extern int CLSIDFromString(
			[MarshalAs(UnmanagedType.LPWStr)] string lpsz,
			out Guid clsid);
		#endregion

		#region ーインターフェイス
		#region IStorage インターフェイス 

		/// <summary>
		/// COM calls these methods by vtable slot, so their order must match the native IStorage;
		/// without PreserveSig, a failing HRESULT surfaces as a COMException.
		/// </summary>
		[ComImportAttribute()]
		[GuidAttribute("0000000b-0000-0000-C000-000000000046")]
		[InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
		internal interface IStorage 
		{
			void CreateStream(string pwcsName, uint grfMode, uint reserved1, uint reserved2, out IStream ppstm);
			void OpenStream(string pwcsName, IntPtr reserved1, uint grfMode, uint reserved2, out IStream ppstm); 
			void CreateStorage(string pwcsName, uint grfMode, uint reserved1, uint reserved2, out IStorage ppstg);
			void OpenStorage(string pwcsName, IStorage pstgPriority, uint grfMode, IntPtr snbExclude, uint reserved, out IStorage ppstg);
			void CopyTo(uint ciidExclude, Guid[] rgiidExclude, IntPtr snbExclude, IStorage pstgDest);
			void MoveElementTo(string pwcsName, IStorage pstgDest, String pwcsNewName, uint grfFlags); 
			void Commit(uint grfCommitFlags); 
			void Revert();
			void EnumElements(uint reserved1, IntPtr reserved2, uint reserved3, out IEnumSTATSTG ppenum);
			void DestroyElement(string pwcsName);
			void RenameElement(string pwcsOldName, string pwcsNewName);
			void SetElementTimes(string pwcsName, System.Runtime.InteropServices.ComTypes.FILETIME pctime, System.Runtime.InteropServices.ComTypes.FILETIME patime, System.Runtime.InteropServices.ComTypes.FILETIME pmtime);
			void SetClass(Guid clsid); 
			void SetStateBits(uint grfStateBits, uint grfMask);
			void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, uint grfStatFlag);
		}
		#endregion
		#region IEnumSTATSTG インターフェイス
  
		[ComImport()]
		[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
		[Guid("0000000d-0000-0000-C000-000000000046")]
		internal interface IEnumSTATSTG
		{
			/// <summary>
			/// PreserveSig keeps Next's HRESULT as the return value, so reaching the end of the
			/// enumeration does not throw.
			/// </summary>
			[PreserveSig()]
			uint Next(uint celt, [Out(), MarshalAs(UnmanagedType.LPArray)]System.Runtime.InteropServices.ComTypes.STATSTG[] rgelt, out uint pceltFetched ); 
			void Skip(uint celt); 
			void Reset(); 
			[return: MarshalAs(UnmanagedType.Interface)]IEnumSTATSTG Clone();
		}
		#endregion 
		#region IStream インターフェイス 
		[ComImport()]
		[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
		[Guid("0000000c-0000-0000-C000-000000000046")]
		internal interface IStream
		{
			void Read([Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex=1)]
					  byte[] pv, uint cb, out uint pcbRead);
			void Write([MarshalAs(UnmanagedType.LPArray, SizeParamIndex=1)]
					   byte[] pv, uint cb, out uint pcbWritten); 
			void Seek(long dlibMove, uint dwOrigin, out long plibNewPosition); 
			void SetSize(long libNewSize);
			void CopyTo(IStream pstm, long cb, out long pcbRead, out long pcbWritten); 
			void Commit(uint grfCommitFlags); 
			void Revert();
			void LockRegion(long libOffset, long cb, uint dwLockType);
			void UnlockRegion(long libOffset, long cb, uint dwLockType); 
			void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, uint grfStatFlag);
			void Clone(out IStream ppstm);
		}
		#endregion
		#endregion

		#region 列挙型
		/// <summary>
		/// DIRECT, READ and FAILIFTHERE are zero, so OR-ing them in adds nothing; they apply
		/// whenever no other bit of their group is set.
		/// </summary>
		[Flags]
		internal enum STGM
		{
			// アクセスモードを記す
			DIRECT				= 0x00000000,
			TRANSACTED			= 0x00010000,
			SIMPLE				= 0x08000000,
			
			READ				= 0x00000000,
			WRITE				= 0x00000001,
			READWRITE			= 0x00000002,

			SHARE_DENY_NONE		= 0x00000040,
			SHARE_DENY_READ		= 0x00000030,
			SHARE_DENY_WRITE	= 0x00000020,
			SHARE_EXCLUSIVE		= 0x00000010,
			PRIORITY			= 0x00040000,

			DELETEONRELEASE		= 0x04000000,
			NOSCRATCH			= 0x00100000,

			CREATE				= 0x00001000,
			CONVERT				= 0x00020000,
			FAILIFTHERE			= 0x00000000,

			NOSNAPSHOT			= 0x00200000,

			DIRECT_SWMR         = 0x00400000
		}
		#endregion

		#region フィールド
		//OLEストレージ
		internal IStorage storage;
		//ストリーム
		protected IStream stream;
		//サイズ
		protected long cbSize;

		//破棄されているか
		protected bool disposed = false;

		//読み込みメモリーストリーム
		protected MemoryStream memoryStream = null;
		//ストリームモード
		protected StreamMode streamMode = StreamMode.ReadOnly;
		//不規則なSeekか
		protected bool isIrregularSeek = false;
		#endregion

		#region 外部メソッドを隠蔽するメソッド
		#region public OleStorage()
		/// <summary>
		/// OleStorageのデフォルトコンストラクタです。
		/// </summary>
		public OleStorage()
		{
		}
		#endregion
		#region public OleStorage(string pwcsName)
		/// <summary>
		/// Open Storageをして、コンストラクタを構築して返します。
		/// </summary>
		/// <param name="pwcsName">ファイル名</param>
		public OleStorage(string pwcsName)
		{
			// A constructor cannot return the bool result, so a failed open shows only as storage
			// being null.
			OpenStorage(pwcsName);
		}
		#endregion

		#region public void Dispose()
		/// <summary>
		/// OLEの解放を行います。
		/// </summary>
		public void Dispose()
		{
			// Public であり Virtual でないこのメソッドに対して, 
			// 呼び出し元は派生クラスの実装を呼び出すことができません。
			// このクラスから Protected であり Virtual な Dispose メソッドを呼び出します。
			Dispose(true);

			//このインスタンスの Finalize メソッドが呼び出されないようにします。
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// 解放の本体を記すメソッドです。
		/// </summary>
		/// <param name="disposing"></param>
		protected virtual void Dispose(bool disposing)
		{
			//破棄されてなかったら
			if (!disposed)
			{
				//Trueだったら
				if (disposing)
				{
					//ストリームを解放
					CloseStream();

					//ストリージを解放
					CloseStorage(false);
				}

				//破棄してあることを示す
				disposed = true;
			}
		}
		#endregion
		#endregion

		#region OLE構造体に対するメソッド
		#region internal bool OpenStorage(string pwcsName)
		/// <summary>
		/// Open Storageをします。
		/// </summary>
		/// <param name="pwcsName">ファイル名</param>
		internal virtual bool OpenStorage(string pwcsName)
		{
			// Any storage already held is released without committing before it is replaced.
			if (storage != null)
			{
				CloseStorage(false);
			}
			// Cleared so Length reads 0 until OpenStream records a stream's size.
			cbSize = 0;
			// No access bits means read access, because READ is zero, in transacted mode.
			int ret = StgOpenStorage(pwcsName, null, STGM.TRANSACTED, IntPtr.Zero, 0, out storage);
			// Any nonzero HRESULT counts as failure, including success codes other than zero.
			if (ret != 0)
			{
				return false;
			}
			if (storage == null)
			{
				return false;
			}
			return true;
		}
		#endregion

		#region internal bool CreateStorage(string pwcsName)
		/// <summary>
		/// ストレージを作ります。
		/// </summary>
		/// <param name="pwcsName">ファイル名</param>
		internal virtual bool CreateStorage(string pwcsName)
		{
			if (storage != null)
			{
				CloseStorage(false);
			}
			cbSize = 0;
			// CREATE replaces an existing file, READWRITE allows writing and SHARE_EXCLUSIVE shuts
			// out other openers; without TRANSACTED the file is in direct mode.
			int ret =StgCreateDocfile(pwcsName,STGM.CREATE | STGM.READWRITE | STGM.SHARE_EXCLUSIVE ,0, out storage);
			if (ret != 0)
			{
				return false;
			}
			if (storage == null)
			{
				return false;
			}
			return true;
		}
		#endregion

		#region internal bool OpenStream(string pwcsName)
		/// <summary>
		/// 指定のOleストリームを開きます。
		/// </summary>
		/// <param name="pwcsName">ストリーム名</param>
		internal bool OpenStream(string pwcsName)
		{
			if (storage == null)
			{
				return false;
			}
			// A failing HRESULT is thrown here as a COMException, so the null check below only
			// covers a call that succeeds with no stream.
			storage.OpenStream(pwcsName,
				IntPtr.Zero,
				(uint) STGM.SHARE_EXCLUSIVE,
				0,
				out stream);
			if (stream == null)
			{
				return false;
			}
			//Ole構造体からStatを取得して、サイズを記録する。
			System.Runtime.InteropServices.ComTypes.STATSTG CTStat = new System.Runtime.InteropServices.ComTypes.STATSTG();
			// cbSize sizes the LoadMemory buffer and backs Length; later writes do not update it.
			stream.Stat(out CTStat, (uint) STATFLAG_DEFAULT);
			cbSize = CTStat.cbSize;
			return true;
		}
		#endregion

		#region internal bool LoadMemory()
		/// <summary>
		/// ストリームからメモリーストリーム形式で読み込みます。
		/// </summary>
		internal bool LoadMemory()
		{
			//ストリームモードが書き込みの場合は何もしないで終わります。
			if (streamMode == StreamMode.WriteOnly)
			{
				// WriteOnly mode uses no memory copy, so success is reported without reading.
				return true;
			}

			// Returns false rather than replacing a copy that may hold writes not yet saved.
			if (memoryStream != null)
			{
				return false;
			}
			if (stream == null)
			{
				return false;
			}
			// The whole stream is read in one call: for example, cbSize 4096 gives a 4096-byte
			// buffer, and an empty stream gives an empty buffer.
			byte[] buffer = new Byte[cbSize];
			uint read = 0;
			try
			{
				stream.Read(buffer, (uint) cbSize, out read);
			}
			catch
			{
				return false;
			}
			// Over a supplied buffer the stream stays at cbSize and cannot grow; publiclyVisible
			// true lets SaveMemory call GetBuffer.
			memoryStream = new MemoryStream(buffer, 0, buffer.Length, true, true);
			// A fresh copy starts at position 0, so an earlier out-of-range seek no longer
			// applies.
			isIrregularSeek = false;
			return true;
		} 
		#endregion
		#region internal bool SaveMemory()
		/// <summary>
		/// ストリームに今のメモリーストリームを保存します。
		/// </summary>
		internal bool SaveMemory()
		{
			//ストリームモードが書き込みの場合は何もしないで終わります。
			if (streamMode == StreamMode.WriteOnly)
			{
				return true;
			}
		
			//メモリーストリームストリームを一時ストリームに書き込み
			if (memoryStream == null)
			{
				return false;
			}
			if (stream == null)
			{
				return false;
			}
			// An empty copy writes nothing but still reports success.
			if (memoryStream.Length > 0)
			{
				uint length = (uint) memoryStream.Length;
				uint written = 0;
				long newPosition;
				try
				{
					// The copy overwrites the COM stream from offset 0.
					stream.Seek(0, (uint) STREAM_SEEK_SET, out newPosition);
					// For a growable MemoryStream, GetBuffer can be longer than the data, so the
					// byte count comes from Length.
					stream.Write(memoryStream.GetBuffer(), length, out written);
				}
				catch
				{
					return false;
				}
				// Rewinds the copy so that later reads start at the beginning.
				memoryStream.Position = 0;
			}
			return true;
		}
		#endregion
		#region internal bool ReleaseMemory()
		/// <summary>
		/// メモリーストリームの解放を行います。
		/// </summary>
		internal bool ReleaseMemory()
		{
			//ストリームモードが書き込みの場合は何もしないで終わります。
			if (streamMode == StreamMode.WriteOnly)
			{
				return true;
			}

			//メモリストリーム参照の解放
			if (memoryStream == null)
			{
				// The copy is released only when an open COM stream also exists; otherwise it
				// returns false and the copy is kept.
				return false;
			}
			if (stream == null)
			{
				return false;
			}
			memoryStream.Close();
			memoryStream.Dispose();
			memoryStream = null;
			GC.Collect();
			return true;
		}
		#endregion
		#region internal int ReadStream(byte[] pv, int cb)
		/// <summary>
		/// バイナリをストリームから読み込みます
		/// </summary>
		/// <param name="pv">出力で渡すバイトストリーム</param>
		/// <param name="cb">出力で渡すサイズ</param>
		/// <returns></returns>
		internal int ReadStream(Byte[] pv, int cb)
		{
			//読み込みストリームがあるかどうか
			if (streamMode == StreamMode.ReadOnly && memoryStream != null)
			{
				//もし不規則にSeekして、SeekしたB地点のストリームがない時限定、値を変えるようにしました。
				if (isIrregularSeek == true)
				{
					// After an out-of-range Seek, every read returns 0 until a later Seek
					// succeeds.
					return 0;
				}
				int ret = 0;
				try
				{
					// Near the end of the copy this returns fewer than cb bytes, and 0 at the end;
					// any exception also gives 0.
					ret = memoryStream.Read(pv, 0, cb);
				}
				catch
				{
					return 0;
				}
				return ret;
			}

			// With no memory copy, or outside ReadOnly mode, reads go to the COM stream.
			if (stream == null)
			{
				return 0;
			}
			uint read = 0;
			try
			{
				stream.Read(pv, (uint) cb, out read);
			}
			catch
			{
				return 0;
			}
			return (int) read;
		}
		#endregion
		#region internal int WriteStream(byte[] pv, int cb)

		/// <summary>
		/// バイナリをストリームに書き込みます
		/// </summary>
		/// <param name="pv">入力で渡すバイトストリーム</param>
		/// <param name="cb">入力で渡すサイズ</param>
		/// <returns></returns>
		internal int WriteStream(byte[] pv, int cb)
		{
			// In ReadOnly mode writes go to the memory copy and reach the file only through
			// SaveMemory.
			if (streamMode == StreamMode.ReadOnly)
			{
				if (memoryStream == null)
				{
					// With nothing loaded, a new growable copy starts empty, so the first write
					// lands at offset 0.
					memoryStream = new MemoryStream();
				}
				else
				{
					//もし不規則にSeekして、SeekしたB地点のストリームがない時限定、値を変えるようにしました。
					if (isIrregularSeek == true)
					{
						return 0;
					}
				}
				try
				{
					// A copy built by LoadMemory cannot grow, so writing past cbSize throws and
					// returns 0.
					memoryStream.Write(pv, 0, cb);
				}
				catch
				{
					return 0;
				}
				// MemoryStream.Write either writes all cb bytes or throws, so cb is reported.
				return cb;
			}
		
			if (stream == null)
			{
				return 0;
			}
			uint written = 0;
			try
			{
				stream.Write(pv, (uint) cb, out written);
			}
			catch
			{
				return 0;
			}
			return (int) written;
		}
		#endregion
		#region internal long Seek()
		/// <summary>
		/// 指定したバイト数をストリームの位置から移動し、新しい位置へのポインタを返します。
		/// </summary>
		internal long Seek()
		{
			// Origin 0 is STREAM_SEEK_SET, so this moves to the start.
			return Seek(0, 0);
		}
		#endregion
		#region internal long Seek(long dlibMove)
		/// <summary>
		/// 指定したバイト数をストリームの位置から移動し、新しい位置へのポインタを返します。
		/// </summary>
		/// <param name="dlibMove">移動バイト数</param>
		internal long Seek(long dlibMove)
		{
			// This is absolute: Seek(10) moves to offset 10 from the start, not 10 past the
			// current position.
			return Seek(dlibMove, 0);
		}
		#endregion
		#region internal long Seek(long dlibMove, int dwOrigin)
		/// <summary>
		/// 指定したバイト数をストリームの位置から移動し、新しい位置へのポインタを返します。
		/// </summary>
		/// <param name="dlibMove">移動バイト数</param>
		/// <param name="dwOrigin">値「STREAM_SEEK_SET」「STREAM_SEEK_CUR」「STREAM_SEEK_END」</param>
		internal long Seek(long dlibMove, int dwOrigin)
		{
			//読み込みストリームがあるかどうか
			if (streamMode == StreamMode.ReadOnly && memoryStream != null)
			{
				SeekOrigin seek;
				switch (dwOrigin)
				{
					case STREAM_SEEK_SET:
						seek = SeekOrigin.Begin;
						//マイナス値は不規則な値になります
						if (dlibMove < 0)
						{
							// The position is left unchanged and the flag blocks reads and writes
							// on the copy until a valid Seek.
							isIrregularSeek = true;
							return 0;
						}
						break;

					case STREAM_SEEK_END:
						seek = SeekOrigin.End;
						break;

					// Any origin other than SET or END, an unknown code included, is treated as
					// CUR.
					default:
						seek = SeekOrigin.Current;
						break;
				}
				long ret = 0;
				// Each attempt clears the flag first, so one successful seek resumes reads and
				// writes.
				isIrregularSeek = false;
				try
				{
					// For example, on a 100-byte copy Seek(-10, STREAM_SEEK_END) returns 90, while
					// Seek(-200, STREAM_SEEK_CUR) from 50 would land before 0 and throws.
					ret = memoryStream.Seek(dlibMove, seek);
				}
				catch
				{
					// A failed seek returns 0 with the flag set.
					isIrregularSeek = true;
				}
				return ret;
			}

			if (stream == null)
			{
				return 0;
			}
			long plibNewPosition;
			// The COM stream interprets dwOrigin itself, and a failure throws here because the
			// call is not wrapped in a try.
			stream.Seek(dlibMove, (uint) dwOrigin, out plibNewPosition);
			return plibNewPosition;
		}
		#endregion
		#region internal virtual void CloseStorage(bool commit)
		/// <summary>
		/// ストレージを閉じます。
		/// </summary>
		/// <param name="commit">コミットするかどうか</param>
		internal virtual void CloseStorage(bool commit)
		{
			//今のストリームを記録する
			if (commit)
			{
				// Saving has to come before ReleaseMemory, which drops the copy and any writes
				// held only in memory.
				SaveMemory();
			}
			//メモリーストリームを解放する
			ReleaseMemory();
			//ストレージの解放を行います。
			if (storage != null)
			{
				try
				{
					if (commit)
					{
						// Commit errors are swallowed, so the storage is still released but the
						// caller is not told whether changes were kept.
						storage.Commit(OleStorage.STGC_DEFAULT);
					}
				}
				catch
				{
				}
				// Clearing the field lets OpenStorage and CreateStorage see that no storage is
				// held.
				Marshal.ReleaseComObject(storage);
				storage = null;}
		}
		#endregion

		#region internal void CloseStream()
		internal void CloseStream()
		{
			if (stream != null)
			{
				try
				{
					// Commit errors are ignored, so the stream is still released.
					stream.Commit(OleStorage.STGC_DEFAULT);
				}
				catch
				{
				}
				Marshal.ReleaseComObject(stream);
				stream = null;}
		}
		#endregion
		#endregion

		#region プロパティ
		/// <summary>
		/// ストリームのサイズ
		/// </summary>
		public long Length
		{
			get
			{
				// This is the size recorded at OpenStream, or 0 after a storage is opened or
				// created.
				return cbSize;
			}
		}
		/// <summary>
		/// ストリームモード
		/// </summary>
		public StreamMode StreamMode
		{
			set
			{
				// The mode is set-only and defaults to ReadOnly. It decides whether reads, writes
				// and seeks use the memory copy or the COM stream.
				streamMode = value;
			}
		}
		#endregion
	}
}

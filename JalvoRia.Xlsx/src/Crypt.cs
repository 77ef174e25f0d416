/*
 * Decrypts a password-protected workbook stored as an OLE compound file and writes the plain
 * package to a file. DecryptToPackage reads the EncryptionInfo and EncryptedPackage streams, and
 * picks the standard or agile path from the version held in the first four bytes of
 * EncryptionInfo. It then trims the result to the size held in the first eight bytes of the
 * package. Both paths derive a key from the password with a salted, repeated hash and check it
 * against a stored verifier. A mismatch returns null, so the caller gets false.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

using JalvoRia.Ole;

namespace JalvoRia.Xlsx
{
	// パスワード付きブック(複合ファイル)の復号 ECMA-376 標準暗号化 / Agile暗号化
	internal class Crypt
	{
		/// <summary>
		/// Agile data is decrypted in pieces of this many bytes, and each piece gets its own
		/// initialization vector.
		/// </summary>
		private const int		SEGMENT_LENGTH		=4096;		// Agile: EncryptedPackageの区切り
		/// <summary>
		/// The standard path always runs this many hash rounds after the first salted hash.
		/// </summary>
		private const int		SPIN_COUNT_STANDARD	=50000;

		private const string	NS_ENCRYPTION		="http://schemas.microsoft.com/office/2006/encryption";
		private const string	NS_PASSWORD			="http://schemas.microsoft.com/office/2006/keyEncryptor/password";

		private static readonly byte []	blockKeyVerifierInput	={ 0xfe, 0xa7, 0xd2, 0x76, 0x3b, 0x4b, 0x9e, 0x79 };
		private static readonly byte []	blockKeyVerifierValue	={ 0xd7, 0xaa, 0x0f, 0x6d, 0x30, 0x61, 0x34, 0x4e };
		private static readonly byte []	blockKeyEncryptedKey	={ 0x14, 0x6e, 0x0b, 0xe7, 0xab, 0xac, 0xd0, 0xd6 };

		public Crypt ()
		{
		}

		// EncryptionInfoに従ってEncryptedPackageを復号し、packageFileへxlsxとして書き出す
		// パスワード違い・読めない時はfalse
		internal bool DecryptToPackage (
			string		fileName,
			string		packageFile,
			string		password
		)
		{
			byte []		info;
			byte []		package;
			// Both streams are copied into memory and the storage is closed before any decryption
			// starts.
			using (OleStorage	ole	=new OleStorage ()) {
				if (ole.OpenStorage (fileName) == false)
					return (false);
				info	=ReadStream (ole, "EncryptionInfo");
				package	=ReadStream (ole, "EncryptedPackage");
			}
			// Each stream must hold at least its 8-byte prefix: version and flags for
			// EncryptionInfo, and the plain size for EncryptedPackage.
			if (info == null || package == null || info.Length < 8 || package.Length < 8)
				return (false);

			int			major	=BitConverter.ToUInt16 (info, 0);
			int			minor	=BitConverter.ToUInt16 (info, 2);
			byte []		data;
			// Version 4.4 goes to the path described by XML, and major 2 to 4 with minor 2 goes to
			// the standard path. Any other version gives false.
			if (major == 4 && minor == 4)
				data	=DecryptAgile (info, package, password);
			else if (major >= 2 && major <= 4 && minor == 2)
				data	=DecryptStandard (info, package, password);
			else
				return (false);
			if (data == null)
				return (false);

			// 先頭8バイトが元のサイズ
			long		size	=Math.Min (BitConverter.ToInt64 (package, 0), data.Length);
			// FileMode.Create replaces an existing file at packageFile.
			using (FileStream	fs	=new FileStream (packageFile, FileMode.Create, FileAccess.Write))
				fs.Write (data, 0, (int)size);
			return (true);
		}

		private static byte [] ReadStream (OleStorage ole, string streamName)
		{
			try {
				// Any stream left open by an earlier call is closed first. A missing stream,
				// whether reported as false or as an exception, gives null.
				ole.CloseStream ();
				if (ole.OpenStream (streamName) == false)
					return (null);
			}
			catch {
				return (null);		// ストリームがない
			}
			byte []		buffer	=new byte [ole.Length];
			// A short read gives null rather than a partly filled buffer.
			if (ole.ReadStream (buffer, buffer.Length) != buffer.Length)
				return (null);
			return (buffer);
		}

		// 標準暗号化: AES-ECB, SHA-1
		private static byte [] DecryptStandard (byte [] info, byte [] package, string password)
		{
			// Version(4) Flags(4) HeaderSize(4) EncryptionHeader EncryptionVerifier
			int			headerSize	=BitConverter.ToInt32 (info, 8);
			// The key size is read in bits, 16 bytes into the header that starts at offset 12, and
			// converted to bytes. For example, 128 bits gives a 16-byte key.
			int			keySize		=BitConverter.ToInt32 (info, 12 +16) / 8;
			int			verifier	=12 +headerSize;
			// The verifier holds the salt size, the salt, 16 encrypted verifier bytes, the hash
			// size and then 32 encrypted hash bytes. With a salt size of 16 and the verifier at V,
			// the hash size is at V+36 and the hash at V+40.
			int			saltSize	=BitConverter.ToInt32 (info, verifier);
			byte []		salt		=SubArray (info, verifier +4, saltSize);
			byte []		encryptedVerifier		=SubArray (info, verifier +4 +saltSize, 16);
			int			verifierHashSize		=BitConverter.ToInt32 (info, verifier +4 +saltSize +16);
			byte []		encryptedVerifierHash	=SubArray (info, verifier +8 +saltSize +16, 32);

			using (SHA1		sha1	=SHA1.Create ()) {
				byte []		hash	=HashPassword (sha1, salt, password, SPIN_COUNT_STANDARD);
				// The final hash appends block number 0, as four bytes, before the key is derived.
				hash	=sha1.ComputeHash (Concat (hash, BitConverter.GetBytes (0)));
				byte []		buf1	=new byte [64];
				byte []		buf2	=new byte [64];
				// The hash is XORed into the first bytes of each 64-byte buffer, with 0x36 and
				// 0x5c, and the remaining bytes hold the constant alone. The hashes of the two
				// buffers are joined and the first keySize bytes become the key; two 20-byte SHA-1
				// results give 40 bytes.
				for (int i =0; i < 64; i ++) {
					buf1 [i]	=(byte)(0x36 ^ (i < hash.Length ? hash [i] : 0));
					buf2 [i]	=(byte)(0x5c ^ (i < hash.Length ? hash [i] : 0));
				}
				byte []		key		=SubArray (Concat (sha1.ComputeHash (buf1), sha1.ComputeHash (buf2)), 0, keySize);

				// パスワードの確認
				byte []		verifierHash	=sha1.ComputeHash (Decrypt (key, null, encryptedVerifier, 0, encryptedVerifier.Length));
				byte []		decryptedHash	=Decrypt (key, null, encryptedVerifierHash, 0, encryptedVerifierHash.Length);
				if (!SameBytes (verifierHash, decryptedHash, verifierHashSize))
					return (null);
				// Data after the 8-byte size prefix is decrypted in whole 16-byte blocks. & ~15
				// drops a trailing partial block, so 1000 bytes after the prefix become 992.
				return (Decrypt (key, null, package, 8, (package.Length -8) & ~15));
			}
		}

		// Agile暗号化: EncryptionInfoのXMLに従う AES-CBC
		private static byte [] DecryptAgile (byte [] info, byte [] package, string password)
		{
			XmlDocument		doc		=new XmlDocument ();
			// The XML descriptor starts after the 8-byte version and flags prefix.
			doc.Load (new MemoryStream (info, 8, info.Length -8));
			XmlElement		keyData			=(XmlElement)doc.GetElementsByTagName ("keyData", NS_ENCRYPTION) [0];
			XmlElement		encryptedKey	=(XmlElement)doc.GetElementsByTagName ("encryptedKey", NS_PASSWORD) [0];
			// The XmlNodeList indexer returns null when no element matches, so a missing keyData
			// or encryptedKey gives null here.
			if (keyData == null || encryptedKey == null)
				return (null);

			byte []		salt		=Convert.FromBase64String (encryptedKey.GetAttribute ("saltValue"));
			int			keyBytes	=Int32.Parse (encryptedKey.GetAttribute ("keyBits")) / 8;
			byte []		verifierInput	=Convert.FromBase64String (encryptedKey.GetAttribute ("encryptedVerifierHashInput"));
			byte []		verifierValue	=Convert.FromBase64String (encryptedKey.GetAttribute ("encryptedVerifierHashValue"));
			byte []		keyValue		=Convert.FromBase64String (encryptedKey.GetAttribute ("encryptedKeyValue"));
			byte []		secretKey;
			// The hash algorithm is created from the name given in the XML, and the same instance
			// is used for the password hash and all three block keys.
			using (HashAlgorithm	hash	=HashAlgorithm.Create (encryptedKey.GetAttribute ("hashAlgorithm"))) {
				byte []		h		=HashPassword (hash, salt, password, Int32.Parse (encryptedKey.GetAttribute ("spinCount")));

				// パスワードの確認
				byte []		input	=Decrypt (BlockKey (hash, h, blockKeyVerifierInput, keyBytes), salt, verifierInput, 0, verifierInput.Length);
				byte []		inputHash	=hash.ComputeHash (input, 0, Int32.Parse (encryptedKey.GetAttribute ("saltSize")));
				byte []		value	=Decrypt (BlockKey (hash, h, blockKeyVerifierValue, keyBytes), salt, verifierValue, 0, verifierValue.Length);
				if (!SameBytes (inputHash, value, inputHash.Length))
					return (null);
				// The decrypted key value is cut to keyBytes, which drops the bytes that fill out
				// the last cipher block.
				secretKey	=SubArray (Decrypt (BlockKey (hash, h, blockKeyEncryptedKey, keyBytes), salt, keyValue, 0, keyValue.Length), 0, keyBytes);
			}

			// 4096バイト毎に keyDataのソルトとブロック番号から初期ベクトルを作る
			byte []		dataSalt	=Convert.FromBase64String (keyData.GetAttribute ("saltValue"));
			int			blockSize	=Int32.Parse (keyData.GetAttribute ("blockSize"));
			byte []		data		=new byte [package.Length -8];
			using (HashAlgorithm	hash	=HashAlgorithm.Create (keyData.GetAttribute ("hashAlgorithm"))) {
				// The block number starts at 0 and rises by one for each piece. The IV is the hash
				// of the keyData salt followed by the block number as four bytes, fitted to
				// blockSize. For example, 10240 data bytes give pieces of 4096, 4096 and 2048 with
				// blocks 0, 1 and 2.
				for (int block =0, offset =0; offset < data.Length; block ++, offset +=SEGMENT_LENGTH) {
					byte []		iv		=FixSize (hash.ComputeHash (Concat (dataSalt, BitConverter.GetBytes (block))), blockSize);
					byte []		plain	=Decrypt (secretKey, iv, package, 8 +offset, Math.Min (SEGMENT_LENGTH, data.Length -offset));
					Buffer.BlockCopy (plain, 0, data, offset, plain.Length);
				}
			}
			return (data);
		}

		// H0 =H(salt +password) Hn =H(n +Hn-1)
		private static byte [] HashPassword (HashAlgorithm hash, byte [] salt, string password, int spinCount)
		{
			// The password is encoded as UTF-16. Each round hashes the round number, as four bytes
			// from BitConverter, followed by the previous hash.
			byte []		h	=hash.ComputeHash (Concat (salt, Encoding.Unicode.GetBytes (password)));
			for (int i =0; i < spinCount; i ++)
				h	=hash.ComputeHash (Concat (BitConverter.GetBytes (i), h));
			return (h);
		}

		private static byte [] BlockKey (HashAlgorithm hash, byte [] h, byte [] blockKey, int keyBytes)
		{
			// The block key is the hash of the password hash followed by the given block constant,
			// fitted to keyBytes.
			return (FixSize (hash.ComputeHash (Concat (h, blockKey)), keyBytes));
		}

		// 足りない分は0x36で埋める
		private static byte [] FixSize (byte [] bytes, int size)
		{
			// Longer input is cut and shorter input is padded with 0x36. For example, a 20-byte
			// hash fitted to 32 bytes ends with 12 bytes of 0x36.
			byte []		result	=new byte [size];
			for (int i =0; i < size; i ++)
				result [i]	=(i < bytes.Length ? bytes [i] : (byte)0x36);
			return (result);
		}

		// iv がnullならECB
		private static byte [] Decrypt (byte [] key, byte [] iv, byte [] data, int offset, int count)
		{
			using (Aes		aes	=Aes.Create ()) {
				// A null iv selects ECB and any other iv selects CBC. No padding is removed, so
				// count must be a whole number of 16-byte blocks.
				aes.Mode		=(iv == null ? CipherMode.ECB : CipherMode.CBC);
				aes.Padding		=PaddingMode.None;
				aes.Key			=key;
				if (iv != null)
					aes.IV		=iv;
				using (ICryptoTransform	decryptor	=aes.CreateDecryptor ())
					return (decryptor.TransformFinalBlock (data, offset, count));
			}
		}

		private static byte [] Concat (byte [] a, byte [] b)
		{
			byte []		result	=new byte [a.Length +b.Length];
			Buffer.BlockCopy (a, 0, result, 0, a.Length);
			Buffer.BlockCopy (b, 0, result, a.Length, b.Length);
			return (result);
		}

		private static byte [] SubArray (byte [] bytes, int offset, int count)
		{
			byte []		result	=new byte [count];
			Buffer.BlockCopy (bytes, offset, result, 0, count);
			return (result);
		}

		private static bool SameBytes (byte [] a, byte [] b, int count)
		{
			// If either array is shorter than count, the arrays never match.
			if (a.Length < count || b.Length < count)
				return (false);
			for (int i =0; i < count; i ++) {
				if (a [i] != b [i])
					return (false);
			}
			return (true);
		}
	}
}

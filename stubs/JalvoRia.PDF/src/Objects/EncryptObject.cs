// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): the passwords and permissions of an encrypted file.
using JalvoRia.ExcelCreator;

namespace JalvoRia.PDF.Objects
{
	/// <summary>
	/// Encryption of a document: set the passwords, the strength and the permissions, then
	/// MakeKey; the writer encrypts the file with what MakeKey fixed (PDFsharp computes the key).
	/// </summary>
	public class EncryptObject
	{
		internal string userKey;
		internal string ownerKey;

		/// <summary>Password that opens the file with full rights.</summary>
		public string OwnerPassword { get; set; }

		/// <summary>Password that opens the file with the PDFPermit rights; empty opens it without one.</summary>
		public string UserPassword { get; set; }

		/// <summary>RC4 with a 40-bit (NO40bit) or 128-bit (NO128bit) key.</summary>
		public PDFEncryptionType PDFEncryptionType { get; set; }

		/// <summary>What a reader opening with the user password may do.</summary>
		public PDFPermit PDFPermit { get; set; }

		/// <summary>
		/// Fixes the passwords the key is made from. As the PDF standard does, a missing owner
		/// password takes the user password, so the file is still encrypted.
		/// </summary>
		public void MakeKey()
		{
			userKey = UserPassword ?? "";
			ownerKey = string.IsNullOrEmpty(OwnerPassword) ? userKey : OwnerPassword;
		}
	}
}

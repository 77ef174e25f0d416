namespace JalvoRia.Xlsx
{
	/// <summary>
	/// シリアライズレコードの識別子（SerializeHeader.id）
	/// </summary>
	internal enum SerializeRecordId : short
	{
		Book_PrimeRecord = 1,		// XlsxBookData の設定
		Zip_PrimeRecord,			// XlsxZip の設定
		XmlsEntry_Record,			// XmlsEntry のファイル情報（XMLSENTRY_RECORDSIZE）
		XmlsEntry_FullName,			// XmlsEntry.fullName
		XmlsEntry_FileName,			// XmlsEntry.fileName
		XmlsEntry_Data,				// XmlsEntry のデータ本体
	}
}

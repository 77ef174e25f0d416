/*
 * Turns a book's state into a flat table of serialized records and rebuilds it from them.
 * BackupBookData writes one record for the book flag, then, for each zip entry, an 84-byte header
 * record followed by optional full-name, file-name and data records. RestoreBookData walks
 * serializeTable in order and rebuilds a fresh XlsxZip. Name and data records are applied to the
 * entry created by the most recent XmlsEntry_Record, so the table must keep the order
 * Backup_ZipRecord writes. Part XML and .rels data is reopened as XmlReader instances, and the raw
 * bytes of worksheets, sharedStrings.xml and calcChain.xml are then dropped.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;
using System.Security;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// XlsxSerializer クラス
    /// </summary>
    internal class XlsxSerializer : Serializer
    {
        /// <summary>
        /// XMLSENTRYレコードサイズ
        /// </summary>
        internal const byte XMLSENTRY_RECORDSIZE = 84;


        public XlsxSerializer()
        {
        }

        /// <summary>
        /// Returns 0 on success and -1 on a null book or on any failed record. When baseXlsxZip is
        /// null, only the book record is written.
        /// </summary>
        internal int BackupBookData(XlsxBookData bookData)
        {
            // Release runs before any record is added, even when bookData turns out to be null.
            Release();
            if (bookData == null)
                return -1;
            // SetElementData is called before anything is recorded, and RestoreBookData calls
            // GetElementData after all records have been read.
            bookData.SetElementData();
            if (Backup_BookDataRecord(bookData) != 0)
                return -1;
            if (bookData.baseXlsxZip != null)
            {
                if (Backup_ZipRecord(bookData.baseXlsxZip) != 0)
                    return -1;
            }
            return 0;
        }

        internal int RestoreBookData(ref XlsxBookData bookData, ref XlsxZip xlsxZip)
        {
            // Restores with clearVarnameFlg set to true.
            return this.RestoreBookData(ref bookData, ref xlsxZip, true);
        }

        internal int RestoreBookData(ref XlsxBookData bookData, ref XlsxZip xlsxZip, bool clearVarnameFlg)
        {
            // A null bookData is replaced by a new instance, so the caller always gets a book back
            // through the ref.
            if (bookData == null)
                bookData = new XlsxBookData();

            //XlZip空データ確保
            bookData.baseXlsxZip = new XlsxZip();
            // The caller's xlsxZip is always replaced by the new zip owned by bookData, whatever
            // it referred to before.
            xlsxZip = bookData.baseXlsxZip;

            // Holds the entry that the following FullName, FileName and Data records fill in. Each
            // XmlsEntry_Record replaces it, so those records must come after their own header
            // record.
            XmlsEntry aXmlsEntry = null;
            for (int i = 0; i < serializeTable.Count; i++)
            {
                SerializeRecord rec = (SerializeRecord)serializeTable[i];
                switch ((SerializeRecordId)rec.hdr.id)
                {
                    case SerializeRecordId.Book_PrimeRecord:
                        this.Restore_BookDataRecord(ref bookData, rec);
                        break;

                    case SerializeRecordId.Zip_PrimeRecord:
                        Restore_ZipRecord(ref bookData.baseXlsxZip, rec);
                        break;

                    case SerializeRecordId.XmlsEntry_Record:
                        aXmlsEntry = new XmlsEntry();
                        SetXmlsEntry(rec.data, ref aXmlsEntry);
                        bookData.baseXlsxZip.xmlsEntry.Add(aXmlsEntry);
                        // The base class's temporary path is copied to the entry only when it is
                        // set; otherwise the entry keeps its default.
                        if (!string.IsNullOrEmpty(this.temporaryPath))
                        {
                            aXmlsEntry.temporaryPath = this.temporaryPath;
                        }
                        break;
                    case SerializeRecordId.XmlsEntry_FullName:
                        aXmlsEntry.fullName = System.Text.Encoding.Unicode.GetString(rec.data);
                        break;
                    case SerializeRecordId.XmlsEntry_FileName:
                        aXmlsEntry.fileName = System.Text.Encoding.Unicode.GetString(rec.data);
                        break;
                    case SerializeRecordId.XmlsEntry_Data:
                        this.Restore_XmlsEntryRecord(ref aXmlsEntry, xlsxZip, rec);
                        break;
                }
            }
            bookData.GetElementData(bookData.baseXlsxZip, clearVarnameFlg);
            return 0;
        }

        /// <summary>
        /// Reads the 84-byte header in the same field order GetXmlsEntry writes it: 14 zip
        /// file-info values, 6 date parts, then fileDataSize, each as a 4-byte UInt32. That makes
        /// 21 × 4 = 84 bytes. A null buffer or entry leaves the entry unchanged.
        /// </summary>
        private void SetXmlsEntry(byte[] bytes, ref XmlsEntry xmlsEntry)
        {
            if ((bytes == null) || (xmlsEntry == null))
            {
                return;
            }
            int p = 0;
            xmlsEntry.fileInfo.version = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.version_needed = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.flag = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.compression_method = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.dosDate = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.crc = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.compressed_size = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.uncompressed_size = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.size_filename = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.size_file_extra = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.size_file_comment = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.disk_num_start = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.internal_fa = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.external_fa = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.tmu_date.tm_sec = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.tmu_date.tm_min = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.tmu_date.tm_hour = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.tmu_date.tm_mday = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.tmu_date.tm_mon = BitConverter.ToUInt32(bytes, p); p += 4;
            xmlsEntry.fileInfo.tmu_date.tm_year = BitConverter.ToUInt32(bytes, p); p += 4;
            // This size is overwritten later if an XmlsEntry_Data record with a nonzero length
            // follows.
            xmlsEntry.fileDataSize = BitConverter.ToUInt32(bytes, p);
        }

        /// <summary>
        /// データ破棄
        /// </summary>
        internal int DestroyBookData(ref XlsxBookData bookData, ref XlsxZip xlsxZip)
        {
            //xmlsEntryは中でxlsxXmlから作成されるため あとでDisposeしないと不要ファイルがのこる
            if (bookData!=null) bookData.Dispose();
            // Both objects are disposed and the caller's references are cleared, so a second call
            // with the same variables does nothing.
            if (xlsxZip != null) xlsxZip.Dispose();
            bookData = null;
            xlsxZip = null;
            return 0;
        }


        /// <summary>
        /// Copies an entire file into one record whose length is the file length. A negative type
        /// becomes 65. A read that returns fewer bytes than the file length discards the buffer and
        /// returns -3; otherwise the result of AddRecord is returned.
        /// </summary>
        internal int BackupFile(short id, int ext, string fileName, short type)
        {

            SerializeRecord rec = new SerializeRecord();
            int size;
            using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read))
            {
                //データサイズ = ファイルサイズ
                size = (int)fs.Length;

                //データサイズ分のバッファを確保
                rec.data = new byte[size];

                rec.hdr.id = id;
                rec.hdr.ext = ext;
                rec.hdr.len = size;
                if (type < 0) type = 65;
                rec.hdr.type = type;

                // ファイルを読み込む
                if (fs.Read(rec.data, 0, size) != (int)size)
                {
                    fs.Close();
                    rec.data = null;
                    return -3;
                }

                fs.Close();
            }
            return AddRecord(rec);
        }

        private int Backup_BookDataRecord(XlsxBookData bookData)
        {
            if (bookData == null)
                return -1;
            // The book record holds only imageFileNonDeleteMode. BitConverter.GetBytes(bool)
            // produces one byte, which matches the length of 1.
            return (Backup((short)SerializeRecordId.Book_PrimeRecord, -1, (int)(1), System.BitConverter.GetBytes(bookData.imageFileNonDeleteMode), -1));
        }

        private int Restore_BookDataRecord(ref XlsxBookData bookData, SerializeRecord rec)
        {
            if (bookData == null)
                return -1;
            byte[] _actionBookMode = null;
            // Reads back the single byte written by Backup_BookDataRecord and converts it to the
            // bool flag.
            this.Restore(rec, (short)SerializeRecordId.Book_PrimeRecord, 1, ref _actionBookMode);
            bookData.imageFileNonDeleteMode = System.BitConverter.ToBoolean(_actionBookMode, 0);
            return 0;
        }


        private int Restore_XmlsEntryRecord(ref XmlsEntry xmlsEntry, XlsxZip xlsxZip, SerializeRecord rec)
        {
            if (xmlsEntry == null)
                return -1;
            // The payload is copied into a new array, so the entry does not share the record's
            // buffer.
            if (rec.hdr.len > 0)
            {
                xmlsEntry.fileData = new byte[rec.hdr.len];
                xmlsEntry.fileDataSize = (uint)rec.hdr.len;
                Array.Copy(rec.data, xmlsEntry.fileData, rec.hdr.len);
            }
            int len = xmlsEntry.fullName.Length;
            // ext is the last five characters, so ".rels" matches the whole of it, while ".xml"
            // and ".vml" match from index 1. For example, "xl/workbook.xml" gives "k.xml", whose
            // tail ".xml" matches.
            string ext = (len >= 5) ? xmlsEntry.fullName.Substring(len - 5) : null;
            if ((ext != null) && ((string.Compare(ext, 1, ".xml", 0, 4) == 0) || (string.Compare(ext, 0, ".rels", 0, 5) == 0)) || (string.Compare(ext, 1, ".vml", 0, 4) == 0))
            {
                // For vmlDrawing*.vml under xl/drawings/, the data is decoded as UTF-8. A utf-16
                // declaration at the very start is removed, since the replace range is limited to
                // its length. Each "<br>" is escaped to "&lt;br&gt;", and the text is re-encoded
                // with its size updated, all before the XmlReader is built.
                if ((string.Compare(xmlsEntry.fileName, 0, "vmlDrawing", 0, 10) == 0) && xmlsEntry.fileName.EndsWith(".vml") && xmlsEntry.fullName.StartsWith("xl/drawings/"))
                {
                    StringBuilder sb = new StringBuilder(System.Text.Encoding.UTF8.GetString(xmlsEntry.fileData));
                    sb.Replace(@"<?xml version=""1.0"" encoding=""utf-16""?>", "", 0, @"<?xml version=""1.0"" encoding=""utf-16""?>".Length);
                    sb = sb.Replace("<br>", "&lt;br&gt;");
                    xmlsEntry.fileData = System.Text.Encoding.UTF8.GetBytes(sb.ToString());
                    xmlsEntry.fileDataSize = (UInt32)(xmlsEntry.fileData.Length);
                }
                // XmlReader生成 
                xmlsEntry.xlsxXml.reader = System.Xml.XmlReader.Create(new MemoryStream(xmlsEntry.fileData));
                xmlsEntry.xlsxXml.Attach();
                xmlsEntry.xlsxXml.namespaceURI = xmlsEntry.xlsxXml.reader.NamespaceURI;
                // data除去
                if ((string.Compare(xmlsEntry.fileName, 0, "sheet", 0, 5) == 0) && xmlsEntry.fileName.EndsWith(".xml") && xmlsEntry.fullName.StartsWith("xl/worksheets/"))
                {
                    xmlsEntry.fileData = null;
                    xmlsEntry.fileDataSize = 0;
                }
                // data除去
                if ((string.Compare(xmlsEntry.fileName, "sharedStrings.xml") == 0) || (string.Compare(xmlsEntry.fileName, "calcChain.xml") == 0))
                {
                    xmlsEntry.fileData = null;
                    xmlsEntry.fileDataSize = 0;
                }
            }
            return 0;
        }

        /// <summary>
        /// ZIPレコードバックアップ
        /// </summary>
        /// <param name="xlsxZip"></param>
        /// <returns></returns>
        private int Backup_ZipRecord(XlsxZip xlsxZip)
        {
            if (xlsxZip == null)
                return -1;

            //XmlsEntry数
            {
                int size;
                // For each entry, records are written in the order RestoreBookData depends on: the
                // header first, then the full name and file name if they are non-empty, then the
                // data. Return codes -2 to -6 show which step failed.
                int cnt = xlsxZip.xmlsEntry.Count;
                for (int i = 0; i < cnt; i++)
                {
                    XmlsEntry xmlsEntry = xlsxZip.xmlsEntry[i];
                    size = 0;

                    size = Backup((short)SerializeRecordId.XmlsEntry_Record, -1, XlsxSerializer.XMLSENTRY_RECORDSIZE, GetXmlsEntry(xmlsEntry), -1);
                    if (size < 0)
                        return -2;

                    if (!string.IsNullOrEmpty(xmlsEntry.fullName))
                    {
                        size = Backup((short)SerializeRecordId.XmlsEntry_FullName, -1, xmlsEntry.fullName, -1);
                        if (size < 0) return -3;
                    }

                    if (!string.IsNullOrEmpty(xmlsEntry.fileName))
                    {
                        size = Backup((short)SerializeRecordId.XmlsEntry_FileName, -1, xmlsEntry.fileName, -1);
                        if (size < 0) return -4;
                    }

                    //xlsを処理した場合でデータは一時ファイルで保持しているため
                    if (xmlsEntry.xlsxXml.temporaryFile != null)
                    {
                        size = BackupFile((short)SerializeRecordId.XmlsEntry_Data, -1, xmlsEntry.xlsxXml.temporaryFile.GetFileName(), -1);
                        if (size < 0) return -6;
                    }
                    else
                    {
                        // Without a temporary file, a data record is written only when
                        // fileDataSize is nonzero, so empty entries restore with just their
                        // header.
                        if (xmlsEntry.fileDataSize > 0)
                        {
                            size = Backup((short)SerializeRecordId.XmlsEntry_Data, -1, (int)xmlsEntry.fileDataSize, xmlsEntry.fileData, -1);
                            if (size < 0) return -5;
                        }
                    }

                }
            }
            return 0;
        }

        private byte[] GetXmlsEntry(XmlsEntry xmlsEntry)
        {
            // The stream starts with a capacity of exactly 84 bytes and the 21 writes fill it.
            // GetBuffer therefore returns an 84-byte array whose layout matches SetXmlsEntry.
            MemoryStream ms = new MemoryStream(XMLSENTRY_RECORDSIZE);
            try
            {
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.version), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.version_needed), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.flag), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.compression_method), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.dosDate), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.crc), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.compressed_size), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.uncompressed_size), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.size_filename), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.size_file_extra), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.size_file_comment), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.disk_num_start), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.internal_fa), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.external_fa), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.tmu_date.tm_sec), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.tmu_date.tm_min), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.tmu_date.tm_hour), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.tmu_date.tm_mday), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.tmu_date.tm_mon), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileInfo.tmu_date.tm_year), 0, 4);
                ms.Write(BitConverter.GetBytes(xmlsEntry.fileDataSize), 0, 4);
            }
            catch
            {
                // Any write failure returns null instead of a partial header.
                return null;
            }
            return ms.GetBuffer();
        }

        /// <summary>
        /// ZIPレコードリストア
        /// </summary>
        /// <param name="xlsxZip"></param>
        /// <param name="rec"></param>
        /// <returns></returns>
        private int Restore_ZipRecord(ref XlsxZip xlsxZip, SerializeRecord rec)
        {
            if (xlsxZip == null)
                return -1;
            byte[] ztmpdat = null;
            // Up to 4 bytes of the record are read into a local buffer. xlsxZip is left unchanged,
            // and the method returns 0 whenever xlsxZip is non-null.
            this.Restore(rec, (short)rec.hdr.id, 4, ref ztmpdat);

            return 0;
        }


    }
}

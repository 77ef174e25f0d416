/*
 * Maps an xlsx zip package to a list of XmlsEntry parts and back again. LoadXmlx can first decrypt
 * a password-protected file into a temporary file. It then reads every non-empty zip entry into
 * memory and, for XML, rels and VML parts, opens an XmlReader on the root element to capture its
 * namespace; some parts release their bytes afterwards. CreateXmlx and the Append and Copy methods
 * add parts built from template strings or from other entries, and Search finds parts by full
 * path. SaveXmlx writes the list back in order, streaming parts that carry a temporary file from
 * disk and the rest from memory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

using JalvoRia.Compression.Libs.zlib;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Xlsx
{
	internal class XlsxZip : XlsxDisposable
	{
		/// <summary>
		/// Chunk size used when streaming a part's temporary file into the archive.
		/// </summary>
		private const int ZIP_IO_BUFFER_SIZE = 16384;

		/// <summary>
		/// Parts in archive order; SaveXmlx writes them in this order.
		/// </summary>
		internal List <XmlsEntry>	xmlsEntry		=new List <XmlsEntry> ();

		/// <summary>
		/// Folder handed to every TemporaryFile created here and copied into each new entry.
		/// </summary>
		internal string				temporaryPath;
		/// <summary>
		/// With ON_MEMORY_HIBRID, worksheet parts get a search temporary file and drop their
		/// in-memory bytes.
		/// </summary>
		internal StreamMode			streamMode;

		/// <summary>
		/// Filled by LoadXmlx, or reset to a default value when the archive's global info cannot be
		/// read.
		/// </summary>
		private unz_global_info		globalInfo;		// zipファイルのグローバル情報

		public XlsxZip ()
		{
		}
		protected override void Dispose (bool disposing)
		{
			if (!(disposed)) {
				if (disposing) {
					// Each entry is disposed before the list is dropped, which releases the
					// entries' temporary files.
					int		count	=xmlsEntry.Count;
					for (int i =0; i < count; i ++)
						xmlsEntry [i].Dispose ();
					xmlsEntry.Clear ();
					xmlsEntry	=null;		// 必ずInitializeで解放して下さい。
				}
				disposed	=true;
			}
		}

		internal bool LoadXmlx (
			string		fileName,
			string		password
		)
		{
			// Any previously loaded parts are removed from the list before reading begins.
			xmlsEntry.Clear ();
			GC.Collect ();

			TemporaryFile		tf	=new TemporaryFile (temporaryPath);

			// A password is used only when the file starts with the fixed two-character marker
			// read as Shift_JIS. Any other file, even one given with a password, is opened as a
			// plain zip, and a file of two bytes or fewer fails.
			if (!String.IsNullOrEmpty (password)) {
				byte []		fireWorld	=new byte [2];
				try {
					using (FileStream		fs =new FileStream (fileName, FileMode.Open, FileAccess.Read)) {
						if (fs.Length <= 2)
							return (false);
						fs.Read (fireWorld, 0, 2);
					}
				}
				catch {
					return (false);
				}
				if (String.Compare (Encoding.GetEncoding ("shift_jis").GetString (fireWorld), "ﾐﾏ") == 0) {
					Crypt	decrypt	=new Crypt ();
					// Create then Close leaves an empty temporary file whose name receives the
					// decrypted package; on success, unzipping reads from it instead of the
					// original.
					tf.Create (false);
					tf.Close ();
					if (decrypt.DecryptToPackage (fileName, tf.GetFileName (), password) == true) {
						fileName	=tf.GetFileName ();
						tf.Close ();
					}
					else {
						tf.Dispose ();
						return (false);
					}
				}
			}

			UnZip		zipFile		=new UnZip ();
	
			// 暗号化に失敗はしていても、そのまま進む
			if (zipFile.unzOpen (fileName) == false) {
				tf.Dispose ();
				return (false);
			}
			if (zipFile.unzGetGlobalInfo (ref globalInfo) != Zlib.Z_OK)
				globalInfo	=new unz_global_info ();

			int		count	=0;
			// Reads the current entry, then advances; the loop ends when entry info cannot be read
			// or the last entry has been passed.
			do {
				string			szFileName	="";
				string			szComment	="";
				unz_file_info	fileInfo	=new unz_file_info ();
				if (zipFile.unzGetCurrentFileInfo (ref fileInfo, ref szFileName, 512, null, 0, ref szComment, 0) != Zlib.Z_OK)
					break;
				count	++;

				XmlsEntry		xZip	=new XmlsEntry ();
				xZip.fullName					=szFileName;
				xZip.fileInfo					=fileInfo;
				xZip.xlsxXml.namespaceURI		=null;

				xZip.fileDataSize				=fileInfo.uncompressed_size;
				// Only non-empty entries that read back in full are added, so empty entries are
				// left out of the list and out of any later save.
				if (xZip.fileDataSize > 0) {
					xZip.fileData	=new byte [xZip.fileDataSize];

					// ﾌｧｲﾙ名
					int		lastSlash	=0;
					// For "xl/worksheets/sheet1.xml" the last slash is at index 13, so fileName
					// becomes "sheet1.xml"; a name ending in a slash gives an empty name and is
					// skipped.
					for (int i =0; i < szFileName.Length; i ++) {
						if (szFileName [i] == '/')
							lastSlash	=i +1;
					}
					xZip.fileName		=szFileName.Substring (lastSlash);
					// 読み込み
					if (!String.IsNullOrEmpty (xZip.fileName) && ExportToMemory (zipFile, xZip.fileData, xZip.fileDataSize)) {
						int     nameLength      =szFileName.Length;
						// The last five characters cover both extension lengths: "1.xml" is
						// compared from offset 1 and ".rels" from offset 0.
						string  fileExt         =(nameLength >= 5 ? szFileName.Substring (nameLength -5) : null);

						if ((fileExt != null && (String.Compare (fileExt, 1, ".xml", 0, 4) == 0 || String.Compare (fileExt, 0, ".rels", 0, 5) == 0)) ||
							String.Compare (fileExt, 1, ".vml", 0, 4) == 0) {
							if (String.Compare (xZip.fileName, 0, "vmlDrawing", 0, 10) == 0 && xZip.fileName.EndsWith (".vml") && szFileName.StartsWith ("xl/drawings/")) {
								// vmlの場合は、一つXML側で取り込んで<br>に変換しておく
								StringBuilder	hem		=new StringBuilder (Encoding.UTF8.GetString (xZip.fileData));
								// The declaration is removed only where it starts at offset 0,
								// because the replace is limited to that span. Escaping each <br>
								// lets the drawing be read as XML, and SaveXmlx turns it back.
								hem.Replace ("<?xml version=\"1.0\" encoding=\"utf-16\"?>", "", 0, "<?xml version=\"1.0\" encoding=\"utf-16\"?>".Length);
								hem.Replace ("<br>", "&lt;br&gt;");
								xZip.fileData		=Encoding.UTF8.GetBytes (hem.ToString ());
								xZip.fileDataSize	=(uint)xZip.fileData.Length;
							}

							XmlReaderSettings		xmlReaderSettings = new XmlReaderSettings ();
							xmlReaderSettings.IgnoreComments = true;
							xmlReaderSettings.IgnoreProcessingInstructions = true;
							// The reader keeps its own MemoryStream over this array, so clearing
							// fileData below does not affect it.
							xZip.xlsxXml.reader				=XmlReader.Create (new MemoryStream (xZip.fileData), xmlReaderSettings);
							xZip.xlsxXml.Attach ();
							xZip.xlsxXml.namespaceURI		=xZip.xlsxXml.reader.NamespaceURI;
							// Only files named sheet*.xml under xl/worksheets/ get a search
							// temporary file in hybrid mode, and their bytes are then dropped.
							if (streamMode == StreamMode.ON_MEMORY_HIBRID && String.Compare (xZip.fileName, 0, "sheet", 0, 5) == 0 && xZip.fileName.EndsWith (".xml") && szFileName.StartsWith ("xl/worksheets/")) {
								int		lastIndex	=xZip.fileName.Length;
								if (String.Compare (xZip.fileName, lastIndex -4, ".xml", 0, 4) == 0) {
									xZip.searchStream	=new TemporaryFile (temporaryPath);
									xZip.searchStream.Create (false);
									xZip.streamMode		=streamMode;		// ｸﾛｰｽﾞ指定があることがあり、使い回しでは使用しないこと。
								}
								xZip.fileData		=null;
								xZip.fileDataSize	=0;
							}
							if (String.Compare (xZip.fileName, "sharedStrings.xml") == 0 ||	// 必要ならXmlsEntry.searchStreamで探すので、メモリリソースを解放しておく。
								String.Compare (xZip.fileName, "calcChain.xml") == 0) {
								xZip.fileData		=null;
								xZip.fileDataSize	=0;
							}
						}
						// Non-XML parts such as media keep their bytes and are added without being
						// parsed.
						xZip.temporaryPath	=temporaryPath;
						xmlsEntry.Add (xZip);
					}
				}
			} while (zipFile.unzGoToNextFile () != Zlib.Z_END_OF_LIST_OF_FILE);

			zipFile.unzClose ();
			zipFile		=null;

			// Disposes the temporary file that held the decrypted package.
			tf.Dispose ();
			return (true);
		}
		internal bool SaveXmlx (
			string		fileName
		)
		{
			// If any part fails, the archive is closed at once and false is returned, leaving a
			// partly written file.
			Zip		zipFile		=new Zip ();

			if (zipFile.zipOpen (fileName, Zlib.APPEND_STATUS_CREATE) == false)
				return (false);

			int		count	=xmlsEntry.Count;
			for (int i =0; i < count; i ++) {
				// A part with an XML temporary file is streamed from that file; its fileData is
				// not used.
				if (xmlsEntry [i].xlsxXml.temporaryFile != null) {
					if (ZipAppendFromFile (zipFile, (int)xmlsEntry [i].fileInfo.compression_method, xmlsEntry [i].fullName, xmlsEntry [i].xlsxXml.temporaryFile.GetFileName ()) == false) {
						zipFile.zipClose (null);
						return (false);
					}
				}
				else {
					if (String.Compare (xmlsEntry [i].fileName, 0, "vmlDrawing", 0, 10) == 0 && xmlsEntry [i].fileName.EndsWith (".vml") && xmlsEntry [i].fullName.StartsWith ("xl/drawings/")) {
						// vml側に<br>が保存してあると読み込めないので、XMLへ戻します
						StringBuilder	hem	=new StringBuilder (Encoding.UTF8.GetString (xmlsEntry [i].fileData));
						hem.Replace ("&lt;br&gt;", "<br>");
						xmlsEntry [i].fileData		=Encoding.UTF8.GetBytes (hem.ToString ());
						xmlsEntry [i].fileDataSize	=(uint)xmlsEntry [i].fileData.Length;
					}
					// The compression method read from the source archive is reused; new entries
					// default to deflate.
					if (ZipAppendFromMemory (zipFile, (int)xmlsEntry [i].fileInfo.compression_method, xmlsEntry [i].fullName, xmlsEntry [i].fileData, xmlsEntry [i].fileDataSize) == false) {
						zipFile.zipClose (null);
						return (false);
					}
				}
			}

			// zipClose finishes the archive, so a failure here means the written file is
			// incomplete.
			if (zipFile.zipClose (null) != Zlib.Z_OK) {
				return (false);
			}

			zipFile		=null;

			GC.Collect ();
			return (true);
		}
		internal bool CreateXmlx (
		)
		{
			// With no version given, the 2007 template set is used.
			return (CreateXmlx (2007));
		}
		internal bool CreateXmlx (
			int		version
		)
		{
			// Each case adds the same eight parts from different templates. Negative values pick
			// the _S templates for that year, and any unlisted value falls to the default set.
			// Only rels, app, core and theme keep their bytes (setData true).
			switch (version) {
			case -2016:
				AppendXmlsEntry ("[Content_Types].xml",			null,	XlsxInitial.Content_Types);
				AppendXmlsEntry ("_rels/.rels",					null,	XlsxInitial.RootRelationships_S, true);
				AppendXmlsEntry ("docProps/app.xml",			null,	XlsxInitial.app2016_S, true);
				AppendXmlsEntry ("docProps/core.xml",			null,	XlsxInitial.core, true);
				AppendXmlsEntry ("xl/styles.xml",				null,	XlsxInitial.styles2016_S);
				AppendXmlsEntry ("xl/workbook.xml",				null,	XlsxInitial.workbook2016_S);
				AppendXmlsEntry ("xl/_rels/workbook.xml.rels",	null,	XlsxInitial.Relationships);
				AppendXmlsEntry ("xl/theme/theme1.xml",			null,	XlsxInitial.theme2016_S, true);
				break;
			case -2013:
				AppendXmlsEntry ("[Content_Types].xml",			null,	XlsxInitial.Content_Types);
				AppendXmlsEntry ("_rels/.rels",					null,	XlsxInitial.RootRelationships_S, true);
				AppendXmlsEntry ("docProps/app.xml",			null,	XlsxInitial.app2013_S, true);
				AppendXmlsEntry ("docProps/core.xml",			null,	XlsxInitial.core, true);
				AppendXmlsEntry ("xl/styles.xml",				null,	XlsxInitial.styles2013_S);
				AppendXmlsEntry ("xl/workbook.xml",				null,	XlsxInitial.workbook2013_S);
				AppendXmlsEntry ("xl/_rels/workbook.xml.rels",	null,	XlsxInitial.Relationships);
				AppendXmlsEntry ("xl/theme/theme1.xml",			null,	XlsxInitial.theme2013_S, true);
				break;
			case 2016:
				AppendXmlsEntry ("[Content_Types].xml",			null,	XlsxInitial.Content_Types);
				AppendXmlsEntry ("_rels/.rels",					null,	XlsxInitial.RootRelationships, true);
				AppendXmlsEntry ("docProps/app.xml",			null,	XlsxInitial.app2016, true);
				AppendXmlsEntry ("docProps/core.xml",			null,	XlsxInitial.core, true);
				AppendXmlsEntry ("xl/styles.xml",				null,	XlsxInitial.styles2016);
				AppendXmlsEntry ("xl/workbook.xml",				null,	XlsxInitial.workbook2016);
				AppendXmlsEntry ("xl/_rels/workbook.xml.rels",	null,	XlsxInitial.Relationships);
				AppendXmlsEntry ("xl/theme/theme1.xml",			null,	XlsxInitial.theme2016, true);
				break;
			case 2013:
				AppendXmlsEntry ("[Content_Types].xml",			null,	XlsxInitial.Content_Types);
				AppendXmlsEntry ("_rels/.rels",					null,	XlsxInitial.RootRelationships, true);
				AppendXmlsEntry ("docProps/app.xml",			null,	XlsxInitial.app2013, true);
				AppendXmlsEntry ("docProps/core.xml",			null,	XlsxInitial.core, true);
				AppendXmlsEntry ("xl/styles.xml",				null,	XlsxInitial.styles2013);
				AppendXmlsEntry ("xl/workbook.xml",				null,	XlsxInitial.workbook2013);
				AppendXmlsEntry ("xl/_rels/workbook.xml.rels",	null,	XlsxInitial.Relationships);
				AppendXmlsEntry ("xl/theme/theme1.xml",			null,	XlsxInitial.theme2013, true);
				break;
			case 2010:
				AppendXmlsEntry ("[Content_Types].xml",			null,	XlsxInitial.Content_Types);
				AppendXmlsEntry ("_rels/.rels",					null,	XlsxInitial.RootRelationships, true);
				AppendXmlsEntry ("docProps/app.xml",			null,	XlsxInitial.app2010, true);
				AppendXmlsEntry ("docProps/core.xml",			null,	XlsxInitial.core, true);
				AppendXmlsEntry ("xl/styles.xml",				null,	XlsxInitial.styles2010);
				AppendXmlsEntry ("xl/workbook.xml",				null,	XlsxInitial.workbook2010);
				AppendXmlsEntry ("xl/_rels/workbook.xml.rels",	null,	XlsxInitial.Relationships);
				AppendXmlsEntry ("xl/theme/theme1.xml",			null,	XlsxInitial.theme2010, true);
				break;
			default:	//　2007
				AppendXmlsEntry ("[Content_Types].xml",			null,	XlsxInitial.Content_Types);
				AppendXmlsEntry ("_rels/.rels",					null,	XlsxInitial.RootRelationships, true);
				AppendXmlsEntry ("docProps/app.xml",			null,	XlsxInitial.app, true);
				AppendXmlsEntry ("docProps/core.xml",			null,	XlsxInitial.core, true);
				AppendXmlsEntry ("xl/styles.xml",				null,	XlsxInitial.styles);
				AppendXmlsEntry ("xl/workbook.xml",				null,	XlsxInitial.workbook);
				AppendXmlsEntry ("xl/_rels/workbook.xml.rels",	null,	XlsxInitial.Relationships);
				AppendXmlsEntry ("xl/theme/theme1.xml",			null,	XlsxInitial.theme, true);
				break;
			}
			return (true);
		}
		internal XmlsEntry AppendXmlsEntry (
			string		name,
			string		namespaceURI,
			string		docData
		)
		{
			return (AppendXmlsEntry (name, namespaceURI, docData, false));
		}
		/// <summary>
		/// Parses docData once to record the root namespace, then keeps the bytes only when setData
		/// is true.
		/// </summary>
		internal XmlsEntry AppendXmlsEntry (
			string		name,
			string		namespaceURI,
			string		docData,
			bool		setData
		)
		{
			XmlsEntry		xZip	=new XmlsEntry ();
			xZip.fullName		=name;

			// ﾌｧｲﾙ名
			int		lastSlash	=0;
			for (int i =0; i < name.Length; i ++) {
				if (name [i] == '/')
					lastSlash	=i +1;
			}
			xZip.fileName					=name.Substring (lastSlash);
			xZip.xlsxXml.namespaceURI		=namespaceURI;

			xZip.fileData		=Encoding.UTF8.GetBytes (docData);
			xZip.fileDataSize	=(uint)xZip.fileData.Length;

			XmlReaderSettings		xmlReaderSettings = new XmlReaderSettings ();
			xmlReaderSettings.IgnoreComments = true;
			xmlReaderSettings.IgnoreProcessingInstructions = true;
			xZip.xlsxXml.reader			=XmlReader.Create (new MemoryStream (xZip.fileData), xmlReaderSettings);
			xZip.xlsxXml.Attach ();
			xZip.xlsxXml.namespaceURI	=xZip.xlsxXml.reader.NamespaceURI;

			// Unlike LoadXmlx, the hybrid check here uses only the file name, so a sheet*.xml part
			// in any folder gets a search temporary file.
			if (streamMode == StreamMode.ON_MEMORY_HIBRID && String.Compare (xZip.fileName, 0, "sheet", 0, 5) == 0 && xZip.fileName.EndsWith (".xml")) {
				xZip.searchStream	=new TemporaryFile (temporaryPath);
				xZip.searchStream.Create (false);
				xZip.streamMode		=streamMode;		// ｸﾛｰｽﾞ指定があることがあり、使い回しでは使用しないこと。
			}
			if (setData == false) {
				xZip.fileData			=null;
				xZip.fileDataSize		=0;
			}
			xZip.temporaryPath			=temporaryPath;
			xmlsEntry.Add (xZip);
			return (xZip);
		}
		internal XmlsEntry AppendBinaryEntry (
			string		name,
			byte []		data,
			uint		size
		)
		{
			XmlsEntry		xZip	=new XmlsEntry ();
			xZip.fullName			=name;

			// ﾌｧｲﾙ名
			int		lastSlash	=0;
			for (int i =0; i < name.Length; i ++) {
				if (name [i] == '/')
					lastSlash	=i +1;
			}
			xZip.fileName					=name.Substring (lastSlash);

			// The first size bytes of data are copied, so later changes to data do not reach the
			// entry; a shorter data array makes Array.Copy throw.
			xZip.fileDataSize				=size;
			xZip.fileData					=new byte [xZip.fileDataSize];
			Array.Copy (data, xZip.fileData, xZip.fileDataSize);

			xZip.temporaryPath				=temporaryPath;
			xmlsEntry.Add (xZip);
			return (xZip);
		}
		internal XmlsEntry CopyEntry (
			string		name,
			XmlsEntry	sourceXmlsEntry
		)
		{
			// XMLファイル以外はrels/media/wordはバイナリとみなしてそのまま
			if (sourceXmlsEntry.fileData != null && !sourceXmlsEntry.fileName.EndsWith (".xml") && !sourceXmlsEntry.fileName.EndsWith (".vml"))
				return (AppendBinaryEntry (name, sourceXmlsEntry.fileData, sourceXmlsEntry.fileDataSize));

			XmlsEntry		xZip	=new XmlsEntry ();
			xZip.fullName			=name;

			// ﾌｧｲﾙ名
			int		lastSlash	=0;
			for (int i =0; i < name.Length; i ++) {
				if (name [i] == '/')
					lastSlash	=i +1;
			}
			xZip.fileName						=name.Substring (lastSlash);

			xZip.xlsxXml.namespaceURI			=sourceXmlsEntry.xlsxXml.namespaceURI;
			xZip.xlsxXml.isStrict				=sourceXmlsEntry.xlsxXml.isStrict;

			// When the source bytes were released, as for shared strings or hybrid worksheets, the
			// copy gets only the namespace and strict flag, with no data and no reader.
			if (sourceXmlsEntry.fileData != null) {
				xZip.fileDataSize				=sourceXmlsEntry.fileDataSize;
				xZip.fileData					=new byte [xZip.fileDataSize];
				Array.Copy (sourceXmlsEntry.fileData, xZip.fileData, xZip.fileDataSize);

				XmlReaderSettings		xmlReaderSettings = new XmlReaderSettings ();
				xmlReaderSettings.IgnoreComments = true;
				xmlReaderSettings.IgnoreProcessingInstructions = true;
				xZip.xlsxXml.reader			=XmlReader.Create (new MemoryStream (xZip.fileData), xmlReaderSettings);
				xZip.xlsxXml.Attach ();
				xZip.xlsxXml.namespaceURI	=xZip.xlsxXml.reader.NamespaceURI;

				if (streamMode == StreamMode.ON_MEMORY_HIBRID && String.Compare (xZip.fileName, 0, "sheet", 0, 5) == 0 && xZip.fileName.EndsWith (".xml")) {
					xZip.searchStream	=new TemporaryFile (temporaryPath);
					xZip.searchStream.Create (false);
					xZip.streamMode		=streamMode;		// ｸﾛｰｽﾞ指定があることがあり、使い回しでは使用しないこと。
				}
			}
			xZip.temporaryPath				=temporaryPath;
			xmlsEntry.Add (xZip);
			return (xZip);
		}
		internal XmlsEntry Search (
			string		prefix,
			string		name
		)
		{
			// A null prefix counts as empty; the match is exact and case-sensitive on the joined
			// path, and the first match is returned.
			string		fullName	=String.Format ("{0}{1}", prefix != null ? prefix : "", name);

			int		count	=xmlsEntry.Count;
			for (int i =0; i < count; i ++) {
				if (xmlsEntry [i].fullName.Length != 0 && String.Compare (fullName, xmlsEntry [i].fullName) == 0)
					return (xmlsEntry [i]);
			}
			return (null);
		}
		internal int GetNextSerial (
			string		filePath
		)
		{
			// Returns one more than the largest number Tools.wtoi reads after the prefix, or 1
			// when none is above zero; numbers 1 and 3 give 4.
			int		maxCount	=0;
			int		count		=xmlsEntry.Count;
			int		namePos		=filePath.Length;
			for (int i =0; i < count; i ++) {
				XmlsEntry	xZip		=xmlsEntry [i];
				if (xZip.fullName.Length == 0 || String.Compare (xZip.fullName, 0, filePath, 0, namePos, false) == 0) {
					int		c	=Tools.wtoi (xZip.fullName.Substring (namePos));
					if (c > maxCount)
						maxCount	=c;
				}
			}
			return (maxCount +1);
		}

		internal bool Remove (
			XmlsEntry	removeXmlsEntry
		)
		{
			int		count	=xmlsEntry.Count;
			for (int i =0; i < count; i ++) {
				// Matches by reference and removes only the first occurrence; the entry is not
				// disposed.
				if (xmlsEntry [i] == removeXmlsEntry) {
					xmlsEntry.RemoveAt (i);
					return (true);
				}
			}
			return (false);
		}

		private bool ExportToMemory (
			UnZip		unZip,
			byte []		data,
			uint		fileSize
		)
		{
			if (unZip.unzOpenCurrentFile () != Zlib.Z_OK)
				return (false);
			int		size;
			// Reads the whole current entry in one call and succeeds only if exactly fileSize
			// bytes arrive; the entry is closed either way.
			size	=unZip.unzReadCurrentFile (ref data, fileSize);
			unZip.unzCloseCurrentFile ();

			if (size != (long)fileSize)
				return (false);

			return (true);
		}
		private bool SetTimeStamp (
			string			fileName,
			ref uint		dt
		)
		{
			FileInfo		fi	=new FileInfo (fileName);
			if (fi.Exists == false)
				return (false);

			// Packs the file's creation time as a DOS date in the high 16 bits and a DOS time in
			// the low 16 bits.
			DateTime		fileTime	=fi.CreationTime;

			ushort		dosDate	=0;
			dosDate	|= (ushort)(((ushort)(fileTime.Day    & 31)) <<  0);	// (0-31)
			dosDate	|= (ushort)(((ushort)(fileTime.Month  & 15)) <<  5);	// (0-12)
			dosDate	|= (ushort)(((ushort)(fileTime.Year - 1980 & 127)) <<  9);	// (127+1980=2107)

			ushort		dosTime	=0;
			// DOS time counts two-second steps, so odd seconds round up: 45 seconds gives 23. With
			// minute 30 and hour 10, the time word is 23 + 30*32 + 10*2048 = 21463.
			if (fileTime.Second % 2 == 0)
				dosTime	|= (ushort)(((ushort)(fileTime.Second / 2 & 31)) <<  0);	// (0-31)
			else
				dosTime	|= (ushort)(((ushort)(fileTime.Second / 2 +1 & 31)) <<  0);	// (0-31)
			dosTime	|= (ushort)(((ushort)(fileTime.Minute & 63)) <<  5);	// (0-59)
			dosTime	|= (ushort)(((ushort)(fileTime.Hour   & 31)) << 11);	// (0-23)

			dt =((uint)((ushort)(dosDate & 0xffff)) << 16) | (ushort)(dosTime & 0xffff);

			return (true);
		}
		private bool ZipAppendFromFile (
			Zip				zip,
			int				method,
			string			zipFileName,
			string			fileName
		)
		{
			int				comprType;
			zip_fileinfo	zipInfo;
			// Method 0 stores the part uncompressed; any other value deflates it at level 1.
			if (method == 0)
				comprType	=0;
			else
				comprType	=1;		// Z_BEST_SPEED;

			zipInfo			=new zip_fileinfo ();
			// The timestamp comes from the source file's creation time; a missing file fails here,
			// before anything is written to the archive.
			if (SetTimeStamp (fileName, ref zipInfo.dosDate) == false)
				return (false);

			int			read	;
			int			errCode	=0;

			using (FileStream	fs		=new FileStream (fileName, FileMode.Open, FileAccess.Read)) {
				if (fs == null)
					return (false);

				if (zip.zipOpenNewFileInZip (zipFileName, zipInfo, null, 0, null, 0, null, comprType != 0 ? Zlib.Z_DEFLATED : 0, comprType) != Zlib.Z_OK) {
					fs.Close ();
					return (false);
				}

				byte []		buf		=new byte [ZIP_IO_BUFFER_SIZE];
				// Streams the file in 16 KB chunks; a write error stops the loop, but the zip
				// entry is still closed before false is returned.
				while ((read = fs.Read (buf, 0, ZIP_IO_BUFFER_SIZE)) > 0) {
					if (zip.zipWriteInFileInZip (buf, (uint)read) < Zlib.Z_OK) {
						errCode	=-1;
						break;
					}
				}
			}

			if (zip.zipCloseFileInZip () != Zlib.Z_OK)
				return (false);

			if (errCode != 0)
				return (false);

			return (true);
		}
		private bool ZipAppendFromMemory (
			Zip			zip,
			int			method,
			string		zipFileName,
			byte []		data,
			uint		fileSize
		)
		{
			int				comprType;
			zip_fileinfo	zipInfo;
			if (method == 0)
				comprType	=0;
			else
				comprType	=1;		// Z_BEST_SPEED;

			zipInfo			=new zip_fileinfo ();
			// In-memory parts have no file time; only the day of the month is set, to 1, and the
			// other date fields keep their defaults.
			zipInfo.tmz_date.tm_mday=1;
	
			if (zip.zipOpenNewFileInZip (zipFileName, zipInfo, null, 0, null, 0, null, comprType != 0 ? Zlib.Z_DEFLATED : 0, comprType) != Zlib.Z_OK)
				return (false);

			int			errCode	=0;
			// The whole buffer goes in one write; the zip entry is closed even if that write
			// fails.
			if (zip.zipWriteInFileInZip (data, fileSize) < Zlib.Z_OK)
				errCode	=-1;

			if (zip.zipCloseFileInZip () != Zlib.Z_OK)
				return (false);

			if (errCode != 0)
				return (false);

			return (true);
		}
	}
}

/*
 * Holds the workbook-level model of an xlsx package and keeps its parts consistent while sheets
 * are loaded, added, copied, renamed and deleted. GetElementData must run first: it finds the
 * required parts in an XlsxZip, stores that zip in baseXlsxZip, and parses content types,
 * workbook, theme, relationships, styles, shared strings, calc chain, worksheets and custom
 * properties. It also builds the two sheet lists. Each sheet operation then edits several
 * structures together: sheetDataList and workbook.sheets, searchTable, content type overrides,
 * workbook relationships, defined names, the calc chain, and the active and first tab indexes of
 * the first book view. SetElementData writes changed parts back into their zip entries, and
 * Dispose releases the parts the book holds. Most style, font, number format, shared string and
 * defined name lookups return null or -1 when the part is absent; GetXf, SearchNumFmtNo,
 * SearchDefinedNameNo, SearchStringNo and SearchCalcChain create the missing part instead.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;
using System.Globalization;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// The SortArray base supplies BinarySearch and SortedAddChild. In this class both run over
    /// searchTable using ChildCompare below, so sheet lookup by name is a binary search rather than
    /// a scan of sheetDataList.
    /// </summary>
    internal class XlsxBookData : SortArray<XlsxSheetData>
    {
        /// <summary>
        /// Sheets in tab order. Position i here matches position i in workbook.sheets.mainNodeList,
        /// because CreateNewSheet and DeleteSheet insert and remove at the same index in both
        /// lists. Defined-name local sheet ids and book-view tab numbers are positions into this
        /// list.
        /// </summary>
        internal List<XlsxSheetData> sheetDataList = new List<XlsxSheetData>();
        internal XmlsEntry xmlContent_Types;
        internal XmlsEntry xmlRels;
        internal XmlsEntry xmlApp;
        internal XmlsEntry xmlCore;
        internal XmlsEntry xmlWorkbook;
        internal XmlsEntry xmlTheme;
        internal XmlsEntry xmlRelsWorkbook;
        internal XlsxStyles xlsxStyles;
        internal XlsxSharedStrings xlsxSharedStrings;
        internal XlsxCalcChain xlsxCalcChain;
        internal XlsxCustom xlsxCustom;
        /// <summary>
        /// Parsed [Content_Types].xml. Every part added or removed here gets a matching Override
        /// entry added or removed, so the package keeps declaring a content type for each part it
        /// holds.
        /// </summary>
        internal CT_Types contentTypes;
        internal CT_workbook workbook;
        internal CT_app app;
        internal CT_Relationships rootRelationships;
        /// <summary>
        /// Only bit 0x0100 is set in this class, during load, when the workbook has a definedNames
        /// element. The bit is never cleared here.
        /// </summary>
        internal uint validEntryFlags;
        /// <summary>
        /// Rebuilt on each load from the Default entries of the content types, with one bit per
        /// recognised extension; see the switch in GetElementData for the bit that each extension
        /// sets.
        /// </summary>
        internal uint validContentTypeFlags;
        /// <summary>
        /// Scheme colour values indexed like ST_SchemeColorVal. GetElementData fills the table with
        /// defaults and then hands the book to the theme importer. GetThemeSchemeColor falls back
        /// to the defaults while this is null.
        /// </summary>
        internal int[] themeSchemeColorVal;
        /// <summary>
        /// Largest worksheet maxShapeId seen while loading. A copied sheet that has shapes is
        /// renumbered from this value in CreateNewSheet.
        /// </summary>
        internal int maxShapeId;
        /// <summary>
        /// Highest vmlDataNo found across all vmlDrawing parts at load time.
        /// </summary>
        internal int maxVmlDataNo;
        internal int maxDrawingId;
        /// <summary>
        /// Highest maxVmlId found across all vmlDrawing parts at load time.
        /// </summary>
        internal int maxVmlId;
        /// <summary>
        /// Set during load when the workbook carries a conformance attribute. It chooses the strict
        /// or transitional relationship namespace prefix and the strict or plain part templates,
        /// and it is copied onto every part's xlsxXml.
        /// </summary>
        internal bool isStrict;
        internal bool isChangeName;

        /// <summary>
        /// Cached highest table id. A value of -1 means the tables have not been scanned yet; see
        /// GetNextTableIdNo.
        /// </summary>
        internal int tableId_max = -1;
        /// <summary>
        /// While true, sheet and relationship deletion leaves parts reached through the
        /// transitional image relationship type in the zip and only drops the relationship.
        /// SetImageFileNonDeleteMode changes it.
        /// </summary>
        internal bool imageFileNonDeleteMode = true;

        /// <summary>
        /// The same sheet objects as sheetDataList, ordered by name for BinarySearch. A sheet's
        /// name field must be set before it is added, and renaming must remove and re-add the
        /// sheet, as RenameSheet does.
        /// </summary>
        internal List<XlsxSheetData> searchTable = new List<XlsxSheetData>();
        /// <summary>
        /// The package all entry searches, appends and removals go through. It is assigned in
        /// GetElementData, so SearchEntry, AppendEntry and the CreateNew methods need a prior
        /// successful load.
        /// </summary>
        internal XlsxZip baseXlsxZip;
        /// <summary>
        /// Four slots per theme font set. Only slots 0 and 3 receive a non-empty default in the
        /// constructor.
        /// </summary>
        internal string[] themeMajorFontName = new string[4];
        internal string[] themeMinorFontName = new string[4];

        // Clip情報格納用領域
        internal XlsxClipData clipData = new XlsxClipData();

        /// <summary>
        /// Only fills the theme font name defaults. All other fields keep their initialisers until
        /// GetElementData runs.
        /// </summary>
        public XlsxBookData()
        {
            themeMajorFontName[0] = "Cambria";
            themeMajorFontName[1] = "";
            themeMajorFontName[2] = "";
            themeMajorFontName[3] = "ＭＳ Ｐゴシック";
            themeMinorFontName[0] = "Calibri";
            themeMinorFontName[1] = "";
            themeMinorFontName[2] = "";
            themeMinorFontName[3] = "ＭＳ Ｐゴシック";
        }

        /// <summary>
        /// Releases everything the book holds once; the disposed flag makes later calls do nothing.
        /// After a disposing call, sheetDataList and searchTable are null, so no other method may
        /// be used. baseXlsxZip, app and clipData are not disposed here.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    // Each sheet is disposed before the list is cleared; searchTable holds the
                    // same objects, so it is only cleared and not disposed a second time.
                    for (int idx = sheetDataList.Count, i = 0; i < idx; i++)
                    {
                        sheetDataList[i].Dispose();
                    }
                    sheetDataList.Clear();
                    sheetDataList = null;

                    searchTable.Clear();
                    searchTable = null;

                    if (workbook != null)
                    {
                        workbook.Dispose();
                        workbook = null;
                    }
                    if (xlsxStyles != null)
                    {
                        xlsxStyles.Dispose();
                        xlsxStyles = null;
                    }
                    if (contentTypes != null)
                    {
                        contentTypes.Dispose();
                        contentTypes = null;
                    }

                    if (xlsxSharedStrings != null)
                    {
                        xlsxSharedStrings.Dispose();
                        xlsxSharedStrings = null;
                    }
                    if (xlsxCalcChain != null)
                    {
                        xlsxCalcChain.Dispose();
                        xlsxCalcChain = null;
                    }
                    if (xlsxCustom != null)
                    {
                        xlsxCustom.Dispose();
                        xlsxCustom = null;
                    }
                    themeSchemeColorVal = null;
                }
                disposed = true;
            }

        }

        private void Init()
        {
        }

        /// <summary>
        /// Copying is CreateNewSheet with a source name. A null newSheetName gives the copy a
        /// generated name.
        /// </summary>
        internal bool CopySheet(string sourceSheetName, string newSheetName, int insertPosition)
        {
            return CreateNewSheet(newSheetName, insertPosition, sourceSheetName);
        }

        /// <summary>
        /// Uses the current maxSheetId, so the name only matches the newest part number when
        /// maxSheetId was just incremented, as CreateNewSheet does before calling this. For
        /// example, maxSheetId 4 gives "Sheet4".
        /// </summary>
        internal string CreateNewSheetName()
        {
            return string.Format("Sheet{0}", workbook.sheets.maxSheetId);
        }

        /// <summary>
        /// Wires a sheet's back-references to this book and derives worksheet.ownSheetIndex from
        /// the sheetId attribute. The calc chain and defined-name code match sheets by that index
        /// rather than by list position.
        /// </summary>
        internal void LinkOfSheetInfo(XlsxSheetData xlsxSheetData)
        {
            xlsxSheetData.xlsxBookData = this;
            xlsxSheetData.worksheet.xlsxBookData = this;
            xlsxSheetData.worksheet.xlsxSheetData = xlsxSheetData;
            // TryParse leaves ownSheetIndex at 0 when sheetId is not a number.
            int.TryParse(xlsxSheetData.sheet.sheetId.value, out xlsxSheetData.worksheet.ownSheetIndex);
            // CxW修正'
            xlsxSheetData.worksheet.sheetData.xlsxBookData = this;
            xlsxSheetData.worksheet.sheetData.xlsxSheetData = xlsxSheetData;
        }
        /// <summary>
        /// Adds a blank sheet, or a copy of sourceSheetName when it is not null, at insertPosition.
        /// Any out-of-range position, including -1, appends. Returns false, before changing
        /// anything, when the new name is invalid or already taken, or when the source sheet is
        /// missing. After those checks the sheet part, relationship, content type override,
        /// workbook sheet node, search entry, defined names, calc chain and tab indexes are all
        /// updated, and the method returns true.
        /// </summary>
        internal bool CreateNewSheet(string newSheetName, int insertPosition, string sourceSheetName)
        {

            // シート名称の不正チェック'
            if (newSheetName != null)
            {
                // CheckSheetName returns 0 for a name it rejects. A null name skips both checks
                // and is replaced by a generated one further down.
                if (XlsxShared.CheckSheetName(newSheetName) == 0)
                {
                    return false;
                }
            }

            // シート名称の重複チェック'
            if (newSheetName != null)
            {
                // SelectSheet compares names without regard to case, so "sheet1" collides with an
                // existing "Sheet1".
                if (SelectSheet(newSheetName) != null)
                {
                    return false;
                }
            }
            XlsxSheetData sourceXlsxSheetData = null;           // コピー用ソースシート'
            //ファイル検索'
            if (sourceSheetName != null)
            {
                // ■■  該当シートの存在チェック'  
                sourceXlsxSheetData = SelectSheet(sourceSheetName);
                // The source is resolved before any state changes, so a bad source name leaves the
                // book untouched.
                if (sourceXlsxSheetData == null)
                {
                    return false;
                }
            }
            //  ■■  ___ 新規シートの設定 ___'  

            //  シート管理情報 シート番号生成'  
            workbook.sheets.maxSheetId++;
            // The counter is shared by the part name and the sheetId. For example, maxSheetId 3
            // becomes 4, which gives part "/xl/worksheets/sheet4.xml" and sheetId "4", so the new
            // part cannot reuse the name of an existing sheet part.
            string partName = string.Format("/xl/worksheets/sheet{0}.xml", workbook.sheets.maxSheetId);
            // Substring(4) drops "/xl/" because workbook relationship targets are relative to the
            // xl folder, so the target here becomes "worksheets/sheet4.xml". The namespace prefix
            // follows isStrict.
            CT_Relationship ctSheetRelation = workbook.workbookRelationships.CreateRelationship("worksheet", partName.Substring(4), (isStrict) ? "http://purl.oclc.org/ooxml/officeDocument/relationships/" : "http://schemas.openxmlformats.org/officeDocument/2006/relationships/");
            XlsxSheetData xlsxSheetData = new XlsxSheetData();
            // ■■  コンテント情報のオーバライド情報 情報の追加'       
            contentTypes.CreateOverrideOfficedocument(partName, ".spreadsheetml.worksheet+xml");

            // ■■ 該当シートの存在チェック'  
            // 元になるシート情報を読込'
            int version = 0;
            // The template is chosen from the workbook's lastEdited file version and the
            // application's major version. An absent or unparsable lastEdited counts as 0, which
            // selects the base template.
            CT_fileVersion fileVersion = GetFileVersion();
            if (fileVersion != null && XlsxBaseAttr.IsValid(fileVersion.lastEdited))
            {
                int.TryParse(fileVersion.lastEdited.value, out version);
            }
            string appVersion = GetAppVersion();
            // lastEdited 6 with application version "16" uses the 2016 template. Version "15", no
            // version or any other version uses the 2013 template. lastEdited 5 uses the 2010
            // template and anything else the base one. Only the version 6 branch picks a strict
            // variant, and it decides by the workbook conformance attribute.
            switch (version)
            {
                case 6:
                    switch (appVersion)
                    {
                        case "15":
                        case null:
                            if (XlsxBaseAttr.IsValid(workbook.conformance))
                            {
                                xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet2013_S);
                            }
                            else
                            {
                                xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet2013);
                            }
                            break;
                        case "16":
                            if (XlsxBaseAttr.IsValid(workbook.conformance))
                            {
                                xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet2016_S);
                            }
                            else
                            {
                                xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet2016);
                            }
                            break;
                        default:
                            if (XlsxBaseAttr.IsValid(workbook.conformance))
                            {
                                xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet2013_S);
                            }
                            else
                            {
                                xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet2013);
                            }
                            break;
                    }
                    break;
                case 5:
                    xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet2010);
                    break;
                default:
                    xlsxSheetData.xmlsEntry = AppendEntry(partName.Substring(1), null, XlsxInitial.worksheet);
                    break;
            }


            // Substring(1) above drops the leading slash, because zip entry names have no root
            // slash while content type part names do.
            xlsxSheetData.xmlsEntry.xlsxXml.isStrict = isStrict;
            //  ■■  該当シートの読込'  
            //  シート管理情報 シート情報作成'  
            CT_sheet newSheet = workbook.sheets.CreateSheet(false);
            xlsxSheetData.sheet = newSheet;
            xlsxSheetData.myOwnRelationship = ctSheetRelation;
            // The sheet node points at the relationship id just created. GetElementData later
            // finds this sheet's position through that id with SelectId.
            newSheet.r_id.value = ctSheetRelation.Id.value;
            newSheet.internalSheetId = workbook.sheets.maxSheetId;
            // Invariant culture keeps the numeric attribute free of locale-specific formatting.
            newSheet.sheetId.value = newSheet.internalSheetId.ToString(CultureInfo.InvariantCulture);
            newSheet.name.value = newSheetName;
            // Generated names start from the current maxSheetId and count up until SelectSheet
            // finds no clash. For example, with maxSheetId 4 and "Sheet4" already taken, the name
            // becomes "Sheet5".
            if (string.IsNullOrEmpty(newSheet.name.value))
            {
                newSheet.name.value = CreateNewSheetName();
                for (var n = workbook.sheets.maxSheetId; SelectSheet(newSheet.name.value) != null; )
                    newSheet.name.value = string.Format("Sheet{0}", ++n);
            }

            if (xlsxSheetData.xmlsEntry != null)
            {
                if (sourceXlsxSheetData != null)
                {
                    // Flushes the source sheet's in-memory edits into its entry, so the fresh
                    // reader opened next sees the source as it currently stands.
                    sourceXlsxSheetData.SetElementData(sourceXlsxSheetData.xmlsEntry);
                    XmlReaderSettings xrs;
                    xrs = new XmlReaderSettings();
                    xrs.IgnoreComments = true;
                    xrs.IgnoreProcessingInstructions = true;
                    // The new sheet is parsed from the source's temporary file. Comments and
                    // processing instructions are skipped, and the namespace of the first node is
                    // kept for writing back.
                    sourceXlsxSheetData.xmlsEntry.xlsxXml.reader = XmlReader.Create(sourceXlsxSheetData.xmlsEntry.xlsxXml.temporaryFile.GetFileName(), xrs);
                    sourceXlsxSheetData.xmlsEntry.xlsxXml.Attach();
                    sourceXlsxSheetData.xmlsEntry.xlsxXml.namespaceURI = sourceXlsxSheetData.xmlsEntry.xlsxXml.reader.NamespaceURI;
                    // The source drawing gets its own fresh reader so that the drawing content can
                    // be read again for the copy.
                    if (sourceXlsxSheetData.xlsxDrawing != null)
                    {
                        sourceXlsxSheetData.xlsxDrawing.xmlsEntry.xlsxXml.reader = XmlReader.Create(sourceXlsxSheetData.xlsxDrawing.xmlsEntry.xlsxXml.temporaryFile.GetFileName());
                        sourceXlsxSheetData.xlsxDrawing.xmlsEntry.xlsxXml.Attach();
                        sourceXlsxSheetData.xlsxDrawing.xmlsEntry.xlsxXml.namespaceURI = sourceXlsxSheetData.xlsxDrawing.xmlsEntry.xlsxXml.reader.NamespaceURI;
                    }
                    // Parsing the source XML into the new sheet object produces independent cell
                    // and formula objects for the copy.
                    xlsxSheetData.GetElementData(sourceXlsxSheetData.xmlsEntry);
                    // Carries the sheet state attribute over, so a copy of a hidden sheet keeps
                    // the source's state.
                    if (sourceXlsxSheetData.sheet.state != null)
                    {
                        xlsxSheetData.sheet.state.value = sourceXlsxSheetData.sheet.state.value;
                    }

                    // クリティカルセクションチェック

                    if (sourceXlsxSheetData.xmlsEntry.xlsxXml.temporaryFile != null)
                        sourceXlsxSheetData.xmlsEntry.xlsxXml.temporaryFile.Dispose();

                    // Gives the new entry the source's XML data, so the new part starts with the
                    // source content.
                    sourceXlsxSheetData.xmlsEntry.xlsxXml.CopyTo(ref xlsxSheetData.xmlsEntry.xlsxXml);
                    // Renumbers the copy's shapes from the book-wide maxShapeId. Only sheets that
                    // have shapes are renumbered.
                    if (xlsxSheetData.worksheet.maxShapeId != 0)
                    {
                        xlsxSheetData.worksheet.sheetData.SetShapeId(maxShapeId);
                    }
                    LinkOfSheetInfo(xlsxSheetData);
                    xlsxSheetData.worksheet.SetModify();
                    // Clears the tab-selected flag on the copy, so it does not appear selected
                    // alongside the source.
                    xlsxSheetData.SetTabSelected(false);
                }
                else
                {
                    // worksheetの読み込み '                
                    xlsxSheetData.GetElementData(xlsxSheetData.xmlsEntry);
                    xlsxSheetData.worksheet.SetModify();
                    LinkOfSheetInfo(xlsxSheetData);
                }
            }
            // The cached name is the key ChildCompare uses, so it must be set before
            // SortedAddChild.
            xlsxSheetData.name = xlsxSheetData.sheet.name.value;
            SortedAddChild(xlsxSheetData, searchTable);
            // Inserting at the same index in sheetDataList and workbook.sheets keeps the two lists
            // aligned. A position equal to Count or negative takes the append branch instead.
            if (insertPosition >= 0 && insertPosition < sheetDataList.Count)
            {
                // workブックのシートを生成し, 内容をセットする'
                sheetDataList.Insert(insertPosition, xlsxSheetData);
                workbook.sheets.mainNodeList.Insert(insertPosition, newSheet);
                if (workbook.definedNames != null)
                {
                    // Shifts defined names that are local to sheets at or after the insert
                    // position, so they stay attached to the same sheets.
                    workbook.definedNames.InsertSheet(insertPosition, 1);
                }
                // Tab indexes are positions in the list, so inserting before or at the active tab
                // moves it along. For example, active tab 2 and an insert at 1 give active tab 3.
                // The list already holds the new sheet, so the range check in SetActiveSheet
                // accepts the value.
                int activeSheet = GetActiveSheet();
                if (activeSheet > 0 && insertPosition <= activeSheet)
                    SetActiveSheet(++activeSheet);
                // GetFirstSheet also creates the firstSheet attribute when it is missing, which
                // SetFirstSheet relies on.
                int firstSheet = GetFirstSheet();
                if (firstSheet > 0 && insertPosition <= firstSheet)
                    SetFirstSheet(++firstSheet);
            }
            else
            {
                sheetDataList.Add(xlsxSheetData);
                workbook.sheets.mainNodeList.Add(newSheet);
            }

            if (xlsxSheetData.xmlsEntry != null)
            {
                // シートとコピーシートでは, 処理が異なる'
                if (sourceXlsxSheetData != null)
                {
                    // コピーシート'
                    // 対象となるシートのリレーション情報を設定する'
                    if (sourceXlsxSheetData.sheetRelationships != null)
                    {
                        // Copies the relationship targets of the source, such as drawings and
                        // comments, for the new sheet. The drawing and relationship temporary
                        // files of the source are released afterwards.
                        xlsxSheetData.CopyRelationFile(sourceXlsxSheetData);
                        if (sourceXlsxSheetData.xlsxDrawing != null && sourceXlsxSheetData.xlsxDrawing.xmlsEntry != null)
                        {
                            // クリティカルセクションチェック'
                            if (sourceXlsxSheetData.xlsxDrawing.xmlsEntry.xlsxXml.temporaryFile != null)
                                sourceXlsxSheetData.xlsxDrawing.xmlsEntry.xlsxXml.temporaryFile.Dispose();

                        }
                        // クリティカルセクションチェック'
                        if (sourceXlsxSheetData.relsXmlsEntry != null && sourceXlsxSheetData.relsXmlsEntry.xlsxXml.temporaryFile != null)
                            sourceXlsxSheetData.relsXmlsEntry.xlsxXml.temporaryFile.Dispose();

                        // The rels part of the copy starts as a copy of the source's rels XML.
                        sourceXlsxSheetData.relsXmlsEntry.xlsxXml.CopyTo(ref xlsxSheetData.relsXmlsEntry.xlsxXml);
                    }
                    // 計算チェイン情報を追加する'
                    CalcChainSheetCopy(xlsxSheetData.worksheet, sourceXlsxSheetData.worksheet.ownSheetIndex);
                    // ■  コピー先シートで定義された名称のコピーを行う'  
                    DefinedNameSheetCopy(sourceXlsxSheetData.name, insertPosition);

                    // The copied name table still points at the source's text bodies. The loop
                    // below re-points each entry to the text body of the drawing at the same index
                    // in the copy.
                    sourceXlsxSheetData.varName.CopyTo(ref xlsxSheetData.varName);
                    int searchTableMax = sourceXlsxSheetData.varName.searchTable.Count;
                    int figMax = sourceXlsxSheetData.GetDrawCount();
                    for (int i = 0; i < searchTableMax; i++)
                    {
                        XlsxVarNameDef xlsxVarNameDef = sourceXlsxSheetData.varName.searchTable[i];
                        if (xlsxVarNameDef.txBody != null)
                        {
                            xlsxSheetData.varName.searchTable[i].txBody = null;
                            for (int fig = 0; fig < figMax; fig++)
                            {
                                XlsxDrawValue xlsxDrawValue = sourceXlsxSheetData.GetDrawValue(fig);
                                // Drawings are matched by reference identity and then by index.
                                // This assumes the copy's drawings appear in the same order as the
                                // source's. An entry whose text body is not found stays null.
                                if (xlsxDrawValue != null && xlsxDrawValue.txBody_DontTouch == xlsxVarNameDef.txBody)
                                {
                                    xlsxDrawValue = xlsxSheetData.GetDrawValue(fig);
                                    xlsxSheetData.varName.searchTable[i].txBody = xlsxDrawValue.txBody_DontTouch;
                                    break;
                                }
                            }
                        }
                    }

                }
            }
            // Marks the sheet list as changed, so the workbook part is written out on the next
            // save.
            workbook.sheets.SetModify();
        return true;
        }
        /// <summary>
        /// Creates an empty shared string part. The steps are a workbook relationship, a content
        /// type override, an entry from the strict or transitional template, and a parse of that
        /// entry. Used lazily by SearchStringNo.
        /// </summary>
        internal bool CreateNewSharedStrings()
        {
            workbook.workbookRelationships.CreateRelationship("sharedStrings", "sharedStrings.xml", (isStrict) ? "http://purl.oclc.org/ooxml/officeDocument/relationships/" : "http://schemas.openxmlformats.org/officeDocument/2006/relationships/");
            xlsxSharedStrings = new XlsxSharedStrings();
            contentTypes.CreateOverrideOfficedocument("/xl/sharedStrings.xml", ".spreadsheetml.sharedStrings+xml");
            xlsxSharedStrings.xmlsEntry = AppendEntry("xl/sharedStrings.xml", null, (!isStrict) ? XlsxInitial.sharedString : XlsxInitial.sharedString_S);
            xlsxSharedStrings.xmlsEntry.xlsxXml.isStrict = isStrict;

            if (xlsxSharedStrings.xmlsEntry != null)
            {
                // Parsing the freshly appended template produces the sst objects that later
                // lookups and inserts work on.
                xlsxSharedStrings.GetElementData(xlsxSharedStrings.xmlsEntry.xlsxXml.reader);
            }
            xlsxSharedStrings.sst.sst.isValid = true;  // 新規毎は、既存データがないのでタグを戻す。
            xlsxSharedStrings.sst.modify = true;
            return true;
        }
        /// <summary>
        /// Creates an empty calc chain part named sharedCalcs.xml. The steps are a relationship, a
        /// content type override and a template entry. The relationship is stored so that
        /// SetElementData can remove all three again when the chain ends up empty.
        /// </summary>
        internal bool CreateNewCalcChain()
        {

            //  ■■  コンテント情報のオーバライド情報 情報の追加'       
            CT_Relationship ownRelationship = workbook.workbookRelationships.CreateRelationship("calcChain", "sharedCalcs.xml", (isStrict) ? "http://purl.oclc.org/ooxml/officeDocument/relationships/" : "http://schemas.openxmlformats.org/officeDocument/2006/relationships/");
            xlsxCalcChain = new XlsxCalcChain();
            contentTypes.CreateOverrideOfficedocument("/xl/sharedCalcs.xml", ".spreadsheetml.calcChain+xml");
            xlsxCalcChain.ownRelationship = ownRelationship;
            xlsxCalcChain.xmlsEntry = AppendEntry("xl/sharedCalcs.xml", null, (!isStrict) ? XlsxInitial.calcChain : XlsxInitial.calcChain_S);
            xlsxCalcChain.xmlsEntry.xlsxXml.isStrict = isStrict;

            if (xlsxCalcChain.xmlsEntry != null)
            {
                xlsxCalcChain.GetElementData(xlsxCalcChain.xmlsEntry.xlsxXml.reader);
            }

            return true;
        }
        /// <summary>
        /// Creates the styles part when none was loaded. GetXf calls it lazily. The template
        /// follows the same version rules as sheet creation, but here the strict choice comes from
        /// isStrict.
        /// </summary>
        internal bool CreateNewStyles()
        {
            workbook.workbookRelationships.CreateRelationship("styles", "styles.xml", (isStrict) ? "http://purl.oclc.org/ooxml/officeDocument/relationships/" : "http://schemas.openxmlformats.org/officeDocument/2006/relationships/");
            xlsxStyles = new XlsxStyles();
            int index = -1;
            contentTypes.SearchOverrideName("/xl/styles.xml", ref index);
            if (index < 0)
            {
                contentTypes.CreateOverrideOfficedocument("/xl/styles.xml", ".spreadsheetml.styles+xml");
            }
            // An absent lastEdited leaves version 0, which selects the base template.
            int version = 0;
            // xlsxやスマホで作成したxlsxは、2013以前となっているので
            CT_fileVersion fileVersion = GetFileVersion();
            if (fileVersion != null && XlsxBaseAttr.IsValid(fileVersion.lastEdited))
            {
                int.TryParse(fileVersion.lastEdited.value, out version);
            }
            string appVersion = GetAppVersion();
            switch (version)
            {
                case 6:
                    switch (appVersion)
                    {
                        case "15":
                        case null:
                            xlsxStyles.xmlsEntry = AppendEntry("xl/styles.xml", null, (!isStrict) ? XlsxInitial.styles2013 : XlsxInitial.styles2013_S);
                            break;
                        case "16":
                            xlsxStyles.xmlsEntry = AppendEntry("xl/styles.xml", null, (!isStrict) ? XlsxInitial.styles2016 : XlsxInitial.styles2016_S);
                            break;
                        default:
                            xlsxStyles.xmlsEntry = AppendEntry("xl/styles.xml", null, (!isStrict) ? XlsxInitial.styles2013 : XlsxInitial.styles2013_S);
                            break;
                    }
                    break;
                case 5:
                    xlsxStyles.xmlsEntry = AppendEntry("xl/styles.xml", null, XlsxInitial.styles2010);
                    break;
                default:
                    xlsxStyles.xmlsEntry = AppendEntry("xl/styles.xml", null, XlsxInitial.styles);
                    break;
            }
            xlsxStyles.xmlsEntry.xlsxXml.isStrict = isStrict;
            if (xlsxStyles.xmlsEntry != null)
            {
                xlsxStyles.GetElementData(xlsxStyles.xmlsEntry.xlsxXml.reader, isStrict);
            }

            return true;
        }

        /// <summary>
        /// Loads the package and clears the sheets' variable names afterwards.
        /// </summary>
        internal bool GetElementData(XlsxZip xlsxZip)
        {
            return GetElementData(xlsxZip, true);
        }
        /// <summary>
        /// Loads the whole book from xlsxZip. Returns false when [Content_Types].xml, the root
        /// _rels/.rels, xl/workbook.xml or the workbook rels part is missing, or when a worksheet
        /// relationship does not match a sheet. Sheets are first created empty, one per sheet node,
        /// and filled in while the workbook relationships are walked. Defined names are analysed
        /// only after every sheet is loaded, because their formulas refer to sheets.
        /// </summary>
        internal bool GetElementData(XlsxZip xlsxZip, bool clearVarnameFlg)
        {
            xmlContent_Types = xlsxZip.Search(null, "[Content_Types].xml");
            if (xmlContent_Types == null)
                return false;
            xmlRels = xlsxZip.Search(null, "_rels/.rels");
            if (xmlRels == null)
                return false;
            // Core and app properties are optional. A missing app part only means GetAppVersion
            // returns null.
            xmlCore = xlsxZip.Search(null, "docProps/core.xml");
            xmlApp = xlsxZip.Search(null, "docProps/app.xml");
            xmlWorkbook = xlsxZip.Search(null, "xl/workbook.xml");
            if (xmlWorkbook == null)
                return false;
            xmlTheme = xlsxZip.Search(null, "xl/theme/theme1.xml");
            // Stored before any parsing, because LoadRelationships and later steps search through
            // SearchEntry.
            baseXlsxZip = xlsxZip;

            // The flags are reset here, so loading the same object twice reflects only the latest
            // package.
            validContentTypeFlags = 0;
            int entryCount = 0;
            if (xmlContent_Types != null)
            {
                contentTypes = new CT_Types(xmlContent_Types.xlsxXml.reader);
                // A content types part without children receives a standard minimal set of
                // defaults and overrides, for the rels and xml extensions and the core, app,
                // workbook, styles and theme parts.
                if (contentTypes.GetMainChildCount() == 0)
                {   //リレーション情報がない場合は、作成する'
                    contentTypes.CreateDefault("rels", "application/vnd.openxmlformats-package.relationships+xml");
                    contentTypes.CreateDefault("xml", "application/xml");
                    contentTypes.CreateOverride("/docProps/core.xml", "application/vnd.openxmlformats-package.core-properties+xml");
                    contentTypes.CreateOverrideOfficedocument("/docProps/app.xml", ".extended-properties+xml");
                    contentTypes.CreateOverrideOfficedocument("/xl/workbook.xml", ".spreadsheetml.sheet.main+xml");
                    contentTypes.CreateOverrideOfficedocument("/xl/styles.xml", ".spreadsheetml.styles+xml");
                    contentTypes.CreateOverrideOfficedocument("/xl/theme/theme1.xml", ".theme+xml");
                }
                entryCount = contentTypes.childNodeList.Count;
                for (int i = 0; i < entryCount; i++)
                {
                    XlsxBase childRootNode = contentTypes.childNodeList[i];
                    // Every child of the content types is read as a Default entry. The switch
                    // collects one flag bit per image or binary extension found.
                    CT_Default ctDefault = (CT_Default)childRootNode.customClass;
                    if (XlsxBaseAttr.IsValid(ctDefault.extension))
                    {
                        switch (ctDefault.extension.value)
                        {
                            case "jpeg":
                                validContentTypeFlags |= 0x0001u;
                                break;
                            case "gif":
                                validContentTypeFlags |= 0x0002u;
                                break;
                            case "emf":
                                validContentTypeFlags |= 0x0010u;
                                break;
                            case "wmf":
                                validContentTypeFlags |= 0x0008u;
                                break;
                            case "tiff":
                                validContentTypeFlags |= 0x0020u;
                                break;
                            case "png":
                                validContentTypeFlags |= 0x0004u;
                                break;
                            case "bin":
                                // Any "bin" default sets 0x4000. The extra bit 0x8000 is set only
                                // when that default's content type is exactly the VBA project
                                // type.
                                validContentTypeFlags |= 0x4000u;
                                if (String.Compare(ctDefault.contentType.value, "application/vnd.ms-office.vbaProject") == 0)
                                {
                                    validContentTypeFlags |= 0x8000u;
                                }
                                break;
                        }
                    }
                }
            }

            if (xmlApp != null)
                app = new CT_app(xmlApp.xlsxXml.reader);

            // Strict mode is decided by the workbook's conformance attribute, before any theme or
            // relationship work that depends on it.
            workbook = new CT_workbook(xmlWorkbook.xlsxXml.reader);

            if (XlsxBaseAttr.IsValid(workbook.conformance))
                isStrict = true;
            workbook.xlsxBookData = this;

            //▽▽▽▽ シート情報の読み込み　シート情報の生成▽▽▽▽'
            entryCount = workbook.sheets.GetMainChildCount();
            if (workbook.definedNames != null)
            {
                // Records that defined names exist; see validEntryFlags.
                validEntryFlags |= 0x0100u;
            }
            // One placeholder per sheet node, in workbook order, so that the worksheet branch
            // below can store each loaded part at the position SelectId reports.
            for (int i = 0; i < entryCount; i++)
            {
                XlsxSheetData xlsxSheetData = new XlsxSheetData();
                sheetDataList.Add(xlsxSheetData);
            }


            //▽▽▽▽ Themeの設定（読み込みに先立って設定するのは「色」の設定が必要なため）'
            if (xmlTheme == null)
            {
                //  ２．１９．１以降では「xl\theme\theme1.xml」ファイルが必須になった'
                int version = 0;
                // xlsxやスマホで作成したxlsxは、2013以前となっているので
                CT_fileVersion fileVersion = GetFileVersion();
                if (fileVersion != null && XlsxBaseAttr.IsValid(fileVersion.lastEdited))
                {
                    int.TryParse(fileVersion.lastEdited.value, out version);
                }
                string appVersion = GetAppVersion();
                // A missing theme part is generated from a template, because colours must be known
                // before sheets and styles are read. lastEdited 6 picks the 2016 theme for
                // application "16" and the 2013 theme otherwise, each in its strict variant when
                // isStrict. Version 5 gets the 2010 theme and anything else the base theme.
                switch (version)
                {
                    case 6:
                        switch (appVersion)
                        {
                            case "16":
                                if (isStrict)
                                    xmlTheme = xlsxZip.AppendXmlsEntry("xl/theme/theme1.xml", null, XlsxInitial.theme2016_S, true);
                                else
                                    xmlTheme = xlsxZip.AppendXmlsEntry("xl/theme/theme1.xml", null, XlsxInitial.theme2016, true);
                                break;
                            default:
                                if (isStrict)
                                    xmlTheme = xlsxZip.AppendXmlsEntry("xl/theme/theme1.xml", null, XlsxInitial.theme2013_S, true);
                                else
                                    xmlTheme = xlsxZip.AppendXmlsEntry("xl/theme/theme1.xml", null, XlsxInitial.theme2013, true);
                                break;
                        }
                        break;
                    case 5:
                        xmlTheme = xlsxZip.AppendXmlsEntry("xl/theme/theme1.xml", null, XlsxInitial.theme2010, true);
                        break;
                    default:
                        xmlTheme = xlsxZip.AppendXmlsEntry("xl/theme/theme1.xml", null, XlsxInitial.theme, true);
                        break;
                }
            }

            // The table starts from the built-in value for each scheme colour index, and the theme
            // import then receives the book to work with.
            entryCount = ST_SchemeColorVal.GetCount();
            themeSchemeColorVal = new int[entryCount];
            for (int i = 0; i < entryCount; i++)
            {
                themeSchemeColorVal[i] = ST_SchemeColorVal.GetColorFromIndex(i);
            }

            DirectImportTheme directImportTheme = new DirectImportTheme();
            directImportTheme.ImportTheme(xmlTheme.xlsxXml.reader, this);
            // ■■  ___ リレーションの読込み ___'  

            // ブック用のリレーション情報を取得する'
            if (LoadRelationships() == false)
            {
                return false;
            }
            // Workbook relationship types must begin with the strict or the transitional namespace
            // prefix, according to isStrict. The part after the prefix, such as "styles", names
            // the part type.
            int offsetIndex = (!isStrict) ? "http://schemas.openxmlformats.org/officeDocument/2006/relationships/".Length : "http://purl.oclc.org/ooxml/officeDocument/relationships/".Length;

            entryCount = workbook.workbookRelationships.GetMainChildCount();
            XmlsEntry sourceEntry = null;
            for (int i = 0; i < entryCount; i++)
            {
                CT_Relationship ctRelationshipMainNodeList = (CT_Relationship)workbook.workbookRelationships.mainNodeList[i];
                // Skips any type that is no longer than the prefix itself, so the Substring below
                // always leaves at least one character.
                if (ctRelationshipMainNodeList.Type.value.Length < (offsetIndex + 1))
                        continue;
                // The prefix comparison ignores case. Relationships from the other namespace, or
                // unrelated ones, are skipped.
                if (String.Compare(ctRelationshipMainNodeList.Type.value, 0, (!isStrict) ? "http://schemas.openxmlformats.org/officeDocument/2006/relationships/" : "http://purl.oclc.org/ooxml/officeDocument/relationships/", 0, offsetIndex, true) != 0)
                    continue;

                string parseName = ctRelationshipMainNodeList.Type.value.Substring(offsetIndex);

                // Targets are resolved under "xl/". A calc chain entry without a reader is still
                // marked strict but not parsed.
                if (String.Compare(parseName, "calcChain") == 0)
                {	// ■■ 計算チェインの情報を読み込む'  
                    sourceEntry = xlsxZip.Search("xl/", ctRelationshipMainNodeList.Target.value);
                    if (sourceEntry != null)
                    {
                        if (sourceEntry.xlsxXml.reader != null)
                        {
                            xlsxCalcChain = new XlsxCalcChain(sourceEntry.xlsxXml.reader);
                            xlsxCalcChain.xmlsEntry = sourceEntry;
                            xlsxCalcChain.ownRelationship = ctRelationshipMainNodeList;
                        }
                        sourceEntry.xlsxXml.isStrict = isStrict;
                    }
                }
                if (String.Compare(parseName, "styles") == 0)
                {
                    sourceEntry = xlsxZip.Search("xl/", ctRelationshipMainNodeList.Target.value);
                    if (sourceEntry != null)
                    {
                        // Styles are parsed together with the strict flag, and the relationship is
                        // kept with the part.
                        xlsxStyles = new XlsxStyles(sourceEntry.xlsxXml.reader, isStrict);
                        xlsxStyles.xmlsEntry = sourceEntry;
                        xlsxStyles.myOwnRelationship = ctRelationshipMainNodeList;
                        sourceEntry.xlsxXml.isStrict = isStrict;
                    }
                }
                else if (String.Compare(parseName, "sharedStrings") == 0)
                {
                    sourceEntry = xlsxZip.Search("xl/", ctRelationshipMainNodeList.Target.value);
                    if (sourceEntry != null)
                    {
                        if (sourceEntry.xlsxXml.reader != null)
                        {

                            // Both flags are forced on for a loaded string table, as the trailing
                            // comment says, so it is written back on save.
                            xlsxSharedStrings = new XlsxSharedStrings(sourceEntry.xlsxXml.reader);
                            xlsxSharedStrings.sst.sst.isValid = true;  // 既存データの有効性は保持する。
                            xlsxSharedStrings.sst.modify = true;
                        }
                        xlsxSharedStrings.xmlsEntry = sourceEntry;
                        xlsxSharedStrings.myOwnRelationship = ctRelationshipMainNodeList;
                        sourceEntry.xlsxXml.isStrict = isStrict;
                    }
                }
                else if (String.Compare(parseName, "worksheet") == 0)
                {
                    sourceEntry = xlsxZip.Search("xl/", ctRelationshipMainNodeList.Target.value);
                    if (sourceEntry != null)
                    {
                        int sheetNo = -1;
                        // SelectId reports the sheet node's position in workbook.sheets for this
                        // relationship id. The same position indexes sheetDataList, because the
                        // placeholders were created in the same order.
                        CT_sheet ctSheet = workbook.sheets.SelectId(ctRelationshipMainNodeList.Id.value, ref sheetNo);
                        // A worksheet relationship without a matching sheet node aborts the whole
                        // load.
                        if (sheetNo < 0 || sheetNo >= sheetDataList.Count)
                            return false;
                        XlsxSheetData xlsxSheetData = sheetDataList[sheetNo];
                        xlsxSheetData.sheet = ctSheet;
                        xlsxSheetData.xmlsEntry = sourceEntry;
                        xlsxSheetData.myOwnRelationship = ctRelationshipMainNodeList;
                        xlsxSheetData.GetElementData(sourceEntry);
                        // Keeps the largest shape id across all sheets for later sheet copies.
                        if (maxShapeId < xlsxSheetData.worksheet.maxShapeId)
                        {
                            maxShapeId = xlsxSheetData.worksheet.maxShapeId;
                        }
                        xlsxSheetData.xlsxBookData = this;
                        xlsxSheetData.worksheet.xlsxBookData = this;
                        xlsxSheetData.worksheet.xlsxSheetData = xlsxSheetData;
                        int.TryParse(xlsxSheetData.sheet.sheetId.value, out xlsxSheetData.worksheet.ownSheetIndex);

                        int readNo = 0;
                        // The number after the first three characters of the relationship id is
                        // passed on, so "rId5" gives 5. A value that does not parse leaves 0.
                        int.TryParse(xlsxSheetData.sheet.r_id.value.Substring(3), out readNo);
                        xlsxSheetData.LoadRelationships(readNo);
                        // シート検索用テーブルを作成する'
                        xlsxSheetData.name = xlsxSheetData.sheet.name.value;
                        // Only sheets whose worksheet part was found get into searchTable.
                        // Placeholders without a part stay in sheetDataList with no worksheet, and
                        // SelectSheet(int) returns null for them.
                        SortedAddChild(xlsxSheetData, searchTable);
                        // Marks the loaded sheet as modified right after reading, so it is written
                        // back on save.
                        xlsxSheetData.worksheet.modify = true;      // 読み込んだ時点の変更は全て有効とする。
                        sourceEntry.xlsxXml.isStrict = isStrict;
                    }
                }
            }
            // When clearVarnameFlg is set, variable names are cleared only on sheets that actually
            // loaded a worksheet.
            if (clearVarnameFlg)
            {
                entryCount = sheetDataList.Count;
                for (int i = 0; i < entryCount; i++)
                {
                    XlsxSheetData sheetData = sheetDataList[i];
                    if (sheetData.worksheet != null)
                        sheetData.ClearVarName();
                }
            }
            // 名称情報のデータ取り込み'  
            entryCount = GetDefinedNameCount();
            {
                // GetDefinedNameCount returns -1 without definedNames, so this loop is skipped.
                // Each formula is analysed against this book now that all sheets and their indexes
                // exist.
                for (int i = 0; i < entryCount; i++)
                {
                    CT_definedName definedName = GetDefinedName(i);       // 名称定義情報の取得'
                    if (definedName == null)
                        continue;
                    // 名称情報の評価       
                    definedName.formulaCtrl.AnalysString(definedName.nodeValue, null, this);
                }
            }
            // ▽▽ 修正BugNo.Tkb14_061（Excelではユーザー定義名として扱わないので、初期化しない）'
            XmlsEntry entry = xlsxZip.Search(null, "docProps/custom.xml");
            // The custom properties part is optional and is parsed only when it is present.
            if (entry != null)
            {
                entry.xlsxXml.isStrict = isStrict;
                xlsxCustom = new XlsxCustom(entry.xlsxXml.reader);
                xlsxCustom.xmlsEntry = entry;
            }

            // Every zip entry is visited. Names containing "vmlDrawing" feed the two VML maxima,
            // and paths containing "xl/charts/" only get the strict flag.
            for (int i = 0; i < xlsxZip.xmlsEntry.Count; i++)
            {
                if (xlsxZip.xmlsEntry[i].fileName.IndexOf("vmlDrawing") >= 0)
                {
                    entry = xlsxZip.xmlsEntry[i];
                    CT_xml ct = new CT_xml(entry.xlsxXml.reader);
                    if (maxVmlDataNo < ct.vmlDataNo)
                    {
                        maxVmlDataNo = ct.vmlDataNo;
                    }
                    if (maxVmlId < ct.maxVmlId)
                    {
                        maxVmlId = ct.maxVmlId;
                    }
                    entry.xlsxXml.isStrict = isStrict;
                }
                if (xlsxZip.xmlsEntry[i].fullName.IndexOf("xl/charts/") >= 0)
                {
                    entry = xlsxZip.xmlsEntry[i];
                    entry.xlsxXml.isStrict = isStrict;
                }
            }
            return true;
        }
        /// <summary>
        /// Writes the in-memory parts back into their entries and stops at the first part that
        /// fails, leaving later parts unwritten. The calc chain step may remove its own part,
        /// override and relationship. Content types and workbook relationships are written after
        /// that step, so those removals are included in the saved package.
        /// </summary>
        internal bool SetElementData()
        {

            if (xmlWorkbook == null)
                return false;
            // 属性情報をセットしてから、XMLノードの情報をセットする

            if (workbook.sheets != null)
            {
                // The workbook part is written only when a sheets collection exists.
                if (workbook.SetElementData(xmlWorkbook, xmlWorkbook.xlsxXml, xmlWorkbook.xlsxXml.namespaceURI) == false)
                    return false;
            }
            if (workbook.sheets != null)
            {
                // Placeholders without a worksheet or without an entry are skipped.
                for (int i = 0; i < sheetDataList.Count; i++)
                {
                    XlsxSheetData xlsxSheetData = sheetDataList[i];
                    if (xlsxSheetData != null && xlsxSheetData.worksheet != null)
                    {
                        if (xlsxSheetData.xmlsEntry != null)
                        {
                            if (xlsxSheetData.SetElementData(xlsxSheetData.xmlsEntry) == false)
                                return false;
                        }
                    }
                }
            }
            if (xlsxStyles != null)
            {
                if (xlsxStyles.SetElementData(xlsxStyles.xmlsEntry, xlsxStyles.xmlsEntry.xlsxXml, xlsxStyles.xmlsEntry.xlsxXml.namespaceURI) == false)
                    return false;
            }


            if (xlsxSharedStrings != null)
            {
                if (xlsxSharedStrings.xmlsEntry != null)
                {
                    if (xlsxSharedStrings.SetElementData(xlsxSharedStrings.xmlsEntry, xlsxSharedStrings.xmlsEntry.xlsxXml, xlsxSharedStrings.xmlsEntry.xlsxXml.namespaceURI) == false)
                        return false;
                }
            }
            if (xlsxCalcChain != null)
            {
                // A modified calc chain that no longer has any entries is dropped from the package
                // entirely rather than written empty. The entry is set to null so later saves skip
                // the chain.
                if (xlsxCalcChain.xmlsEntry != null && xlsxCalcChain.calcChain.modify && xlsxCalcChain.calcChain.searchTable.Count == 0)
                {
                    // コンテントタイプの情報の削除
                    RemoveOverride(xlsxCalcChain.xmlsEntry.fullName);
                    // エントリの削除
                    baseXlsxZip.Remove(xlsxCalcChain.xmlsEntry);
                    // リレーション情報の削除
                    workbook.workbookRelationships.RemoveChild(xlsxCalcChain.ownRelationship);
                    // 計算チェインの削除
                    xlsxCalcChain.xmlsEntry = null;
                }
                else if (xlsxCalcChain.xmlsEntry != null)
                {
                    if (xlsxCalcChain.SetElementData(xlsxCalcChain.xmlsEntry, xlsxCalcChain.xmlsEntry.xlsxXml, xlsxCalcChain.xmlsEntry.xlsxXml.namespaceURI) == false)
                        return false;
                }
            }
            if (contentTypes != null)
            {
                if (contentTypes.SetElementData(xmlContent_Types, xmlContent_Types.xlsxXml,
                        xmlContent_Types.xlsxXml.namespaceURI) == false)
                    return false;
            }
            // Written from xmlRelsWorkbook, which LoadRelationships has set.
            if (workbook.workbookRelationships != null)
            {
                if (workbook.workbookRelationships.SetElementData(xmlRelsWorkbook, xmlRelsWorkbook.xlsxXml, xmlRelsWorkbook.xlsxXml.namespaceURI) == false)
                    return false;
            }
            if (xlsxCustom != null)
            {
                if (xlsxCustom.SetElementData(xlsxCustom.xmlsEntry, xlsxCustom.xmlsEntry.xlsxXml, xlsxCustom.xmlsEntry.xlsxXml.namespaceURI) == false)
                    return false;
            }
            // 最終的には属性情報をセットする'
            return true;
        }

        /// <summary>
        /// Loads xl/_rels/workbook.xml.rels into workbook.workbookRelationships and returns false
        /// when the part is missing. An empty relationships part receives theme and styles
        /// relationships, using the namespace chosen by isStrict.
        /// </summary>
        internal bool LoadRelationships()
        {
            // Format 'part/_rels/< partname>.rels'
            xmlRelsWorkbook = SearchEntry(null, "xl/_rels/workbook.xml.rels");
            if (xmlRelsWorkbook == null)
            {
                return false;
            }
            workbook.workbookRelationships = new CT_Relationships(xmlRelsWorkbook.xlsxXml.reader);
            if (workbook.workbookRelationships.GetMainChildCount() == 0)
            { //リレーション情報がない場合は、作成する'
                workbook.workbookRelationships.CreateRelationship((!isStrict) ? "http://schemas.openxmlformats.org/officeDocument/2006/relationships/theme" : "http://purl.oclc.org/ooxml/officeDocument/relationships/theme", "theme/theme1.xml");
                workbook.workbookRelationships.CreateRelationship((!isStrict) ? "http://schemas.openxmlformats.org/officeDocument/2006/relationships/styles" : "http://purl.oclc.org/ooxml/officeDocument/relationships/styles", "styles.xml");
            }

            return true;
        }
        /// <summary>
        /// Looks up a scheme colour by name through ST_SchemeColorVal's index. Before a load has
        /// filled themeSchemeColorVal, it returns the built-in value for that index.
        /// </summary>
        internal int GetThemeSchemeColor(string schemeColorName)
        {
            int idx = ST_SchemeColorVal.GetIndex(schemeColorName);
            if (themeSchemeColorVal == null)
            {
                return ST_SchemeColorVal.GetColorFromIndex(idx);
            }
            return themeSchemeColorVal[idx];
        }

        // 計算チェイン情報の関数'
        internal bool CalcChainClear(CT_worksheet worksheet, int sx, int sy, int ex, int ey)
        {
            // Removes calc chain entries for cells of worksheet inside columns sx..ex and rows
            // sy..ey. Returns true when there is no chain or no entry, and false only when the
            // start position is not found. DeleteSheet passes the full grid range, 0..16383 and
            // 0..1048575, to clear a whole sheet. The null check keeps the sorting call below from
            // creating a new chain.
            if (xlsxCalcChain == null)
            {
                return true;
            }
            // The arguments 0, 0, 0, false and null are used throughout this class to make sure
            // the chain is sorted and its cells are bound before searchTable is read.
            SearchCalcChain(0, 0, 0, false, null);
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            if (dataCount < 1)
            {
                return true;
            }
            int sheetIndex = worksheet.ownSheetIndex;
            CT_c2 entryCell = new CT_c2();
            entryCell.rx = sx;
            entryCell.ry = sy;
            entryCell.internali = sheetIndex;
            // Finds the first sorted entry at or after this sheet and start cell. The walk below
            // relies on entries being ordered by sheet and then by row.
            int headIndex = xlsxCalcChain.calcChain.BinarySearch(entryCell, SearchMode.FindOfStartPos, xlsxCalcChain.calcChain.searchTable);
            if (headIndex < 0)
                return false;

            // The walk stops at the first entry of another sheet or below row ey. Entries in range
            // but outside columns sx..ex are stepped over.
            while (headIndex < dataCount)
            {
                int tblNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[headIndex]).orgTblNo;
                var workC2 = ((CT_c2)xlsxCalcChain.calcChain.mainNodeList[tblNo]);
                if (workC2.internali != entryCell.internali || workC2.ry > ey)
                    break;
                if (workC2.rx >= sx && workC2.rx <= ex && workC2.ry >= sy && workC2.ry <= ey)
                {
                    CT_c formulaCell = workC2.formulaCell;
                    if (formulaCell != null && formulaCell.f != null)
                    {

                        // A removed formula that is the base of a shared formula first hands its
                        // shared definition on, through MoveSharedFormulaBase, to a cell that
                        // stays.
                        worksheet.xlsxSheetData.MoveSharedFormulaBase(formulaCell, sx, sy, ex, ey);
                    }
                    xlsxCalcChain.calcChain.SetModify();
                    workC2.deleted = true;
                    workC2.orgTblNo = -1;
                    xlsxCalcChain.calcChain.searchTable.RemoveAt(headIndex);
                    // Removing from searchTable shifts the next entry down into this slot.
                    // Decrementing headIndex here and the count keeps that entry from being
                    // skipped.
                    headIndex -= 1;
                    dataCount -= 1;
                }
                headIndex += 1;
            }
            return true;
        }

        // Excel動作と微妙に異なる件修正'
        //  CalXW.Xlsの4.25  挿入セルがVLOOKUP関数'
        //  上のケースの場合＋挿入セルがD6セル→E6セルに変更'
        // 結果は、D50に=MATCH($C6,Sheet1!$C6:$G6,1)が入らない'
        // 修正前はD8,D9,D10は他と同じように、$C6:$G6は$C7:$G7,$C8:$G8,$C9:$G9に変更された'
        // Excelのコピーではセル内容は変わらない', CalcChain はセルの位置情報から修正必要であるため、'
        // ここではcalcChainから取得した関数のリンクをFig等を含めて全てExcelと同じような継承関係にし',
        // 上位からの命令でセル内の関数をコピーしたセル内の関数の文字情報のみ変更するようにする'
        internal bool CalcChainChangeAddress(int rx, int ry, int deleteXCount, int deleteYCount, int moveXCount, int moveYCount, CT_worksheet worksheet)
        {
            // Updates the calc chain after cells of worksheet are inserted or deleted at (rx, ry).
            // It rewrites the references of every chained formula, adjusts shared formula ranges
            // on the changed sheet, and then moves or drops the chain entries of that sheet.
            // Returns true when there is no chain or no entry.
            if (xlsxCalcChain == null)
            {
                return true;
            }
            SearchCalcChain(0, 0, 0, false, null);
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            if (dataCount < 1)
            {
                return true;
            }
            int sheetIndex = worksheet.ownSheetIndex;
            int changeSheetIndex = -1;
            XlsxSheetData changeSheet = null;
            CT_c prevCell = null;
            // The loop runs over the sorted view, so all entries of one sheet are contiguous and
            // the sheet lookup is repeated only when the sheet id changes.
            for (int i = 0; i < dataCount; i++)
            {
                int telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[i]).orgTblNo;
                CT_c2 temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];

                // シートが変更された場合とセルが変更された場合を区別する'
                if (temp.internali != changeSheetIndex)
                {
                    // Entries whose sheet id matches no loaded sheet are skipped completely,
                    // including the position update below.
                    changeSheet = SelectSheetBySheetId((int)temp.internali);
                    if (changeSheet == null)
                    {
                        continue;
                    }
                    changeSheetIndex = (int)temp.internali;
                }
                // ■■ シェアードの場合はシェアードの先頭で行う''
                if (temp.formulaCell != null && temp.formulaCell.f != null)
                {
                    // Consecutive entries can share one formula object. Remembering the previous
                    // one makes each formula's references change only once per call.
                    if (!object.ReferenceEquals(temp.formulaCell, prevCell))
                    {
                        prevCell = temp.formulaCell;
                        CT_f ctf = temp.formulaCell.f;
                        // A formula whose parsed form was edited is first flushed to text and
                        // re-parsed, so the address change works on its current content.
                        if (ctf.formulaCtrl.isModify)
                        {
                            ctf.FlashString();
                            ctf.LoadCtrlString();
                        }
                        // Formulas on every sheet are rewritten, because a formula on another
                        // sheet can refer to the sheet that changed.
                        ctf.ChangeCtrlAddress(sheetIndex, rx, ry, deleteXCount, deleteYCount, moveXCount, moveYCount, true, false);
                        if (sheetIndex == changeSheetIndex)
                        {
                            // 関数先頭が削除された場合'
                            if (XlsxBaseAttr.IsValid(ctf.reference))
                            {
                                // The shared or array range of a formula on the changed sheet is
                                // moved with the same insert or delete parameters as the cells.
                                int srx = ctf.rsx;
                                int sry = ctf.rsy;
                                int erx = ctf.rex;
                                int ery = ctf.rey;
                                int matrix = FormulaCtrl.ChangeAddressXYW(rx, ry, deleteXCount, deleteYCount, moveXCount, moveYCount,
                                                        ref srx, ref sry, 3, ref erx, ref ery, 3, false);
                                // A non-zero result means the range was affected. On an insertion
                                // into a shared formula, the formula is expanded into plain
                                // formulas. Otherwise the new range is stored and the ref text
                                // rebuilt.
                                if (matrix != 0)
                                {
                                    // 行挿入の場合はshared formula解除
                                    if ((moveYCount > 0 || moveXCount > 0) && XlsxBaseAttr.IsValid(ctf.t) && string.Compare(ctf.t.value, "shared") == 0)
                                    {
                                        ExpandAllSharedFormula(changeSheet, i);
                                    }
                                    else
                                    {
                                        ctf.rsx = srx;
                                        ctf.rsy = sry;
                                        ctf.rex = erx;
                                        ctf.rey = ery;
                                        ctf.reference.value = XlsxShared.SetRefAddress(ctf.rsx, ctf.rsy, ctf.rex, ctf.rey);
                                        ctf.SetSharedRef();
                                    }
                                }
                            }
                        }
                    }
                }
                // 影響を受けた計算チェインの処理に先立って位置情報を書き換える'
                // 挿入の指定の場合'
                if (sheetIndex == temp.internali)
                {
                    // Only entries on the changed sheet at or after the change point move. For
                    // example, with ry 10 and moveYCount 2, an entry on row 12 moves to row 14 and
                    // its r text is rebuilt from the new position.
                    if (moveYCount != 0 && temp.ry >= ry || moveXCount != 0 && temp.rx >= rx)
                    {
                        temp.ry = temp.ry + moveYCount;
                        temp.rx = temp.rx + moveXCount;
                        temp.r.value = new XlsxShared.Cells(temp.rx, temp.ry).GetName();
                        xlsxCalcChain.calcChain.SetModify();
                        // A negative move that lands before the change point means the cell was
                        // deleted. For example, with ry 10 and moveYCount -3, row 11 becomes row
                        // 8, which is less than 10, so the entry is removed. Row 15 becomes row 12
                        // and is kept.
                        if (moveYCount != 0 && temp.ry < ry || moveXCount != 0 && temp.rx < rx)
                        {
                            // 指定の計算チェインを無効'
                            temp.deleted = true;
                            temp.orgTblNo = -1;
                            xlsxCalcChain.calcChain.searchTable.RemoveAt(i);
                            // Steps back so that the entry shifted into slot i is not skipped.
                            i = i - 1;
                            dataCount = dataCount - 1;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Turns one shared formula into ordinary formulas. baseIndex must be the sorted position
        /// of the shared formula's base cell. Every later entry on the same sheet with the same
        /// shared index is expanded from the base. The base then loses its si, t and ref values,
        /// which are set to empty strings.
        /// </summary>
        internal bool ExpandAllSharedFormula(XlsxSheetData sheet, int baseIndex)
        {
            // 対象シートのシェアードのインデックスを対象とする'
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            int sheetIndex = sheet.worksheet.ownSheetIndex;
            // 先頭の情報を用いて変換を行う'
            int telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[baseIndex]).orgTblNo;
            CT_c2 temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];
            CT_c formulaCell = temp.formulaCell;
            // 同じシートで情報先が異なるシェアードの数式を展開する'
            for (int i = baseIndex + 1; i < dataCount; i++)
            {
                telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[i]).orgTblNo;
                temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];
                // The scan stops at the first entry of another sheet, so only cells after the base
                // in sorted order are expanded.
                if (temp.internali != sheetIndex)
                {   // 別シート', シェアード番号に連続性がない場合にはGDが壊れる可能性あり'
                    break;
                }
                // セルが存在する場合のみ対象とする(-1が入っている場合あり)'
                if (temp.formulaCell != null)
                {
                    CT_c nextFormulaCell = temp.formulaCell;
                    // Matches by the parsed shared index, so cells belonging to other shared
                    // groups on the sheet are left alone.
                    if (nextFormulaCell.f.internalsi == formulaCell.f.internalsi)
                    {
                        sheet.ExpandSharedFormula(nextFormulaCell, formulaCell, false);
                    }
                }
            }
            // A base with rsx below 0 has already given up its shared definition, so its
            // attributes are left alone.
            if (formulaCell != null && formulaCell.f != null && formulaCell.f.rsx >= 0)
            {
                if (!XlsxBaseAttr.IsValid(formulaCell.f.si))
                {
                    formulaCell.f.si = new XlsxBaseAttr();
                }
                // Missing attributes are created first, so all three can be set to empty text
                // before SetShared refreshes the shared state.
                formulaCell.f.si.value = "";
                if (!XlsxBaseAttr.IsValid(formulaCell.f.t))
                {
                    formulaCell.f.t = new XlsxBaseAttr();
                }
                formulaCell.f.t.value = "";
                if (!XlsxBaseAttr.IsValid(formulaCell.f.reference))
                {
                    formulaCell.f.reference = new XlsxBaseAttr();
                }
                formulaCell.f.reference.value = "";
                formulaCell.f.SetSharedRef();
            }
            return true;
        }

        /// <summary>
        /// Returns the base cell of shared formula sharedIndex on the sheet with id sheetIndex, or
        /// null. Only a cell whose rsx is 0 or more counts as the base. It searches the sorted view
        /// when the chain has not been updated since sorting, and otherwise scans mainNodeList
        /// directly.
        /// </summary>
        internal CT_c GetSharedFomulaBase(int sheetIndex, int sharedIndex)
        {
            if (xlsxCalcChain == null)
            {
                return null;
            }

            // ソート済みでない場合はソートを実施'
            SearchCalcChain(0, 0, 0, false, null);      // ソート処理確定した'
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            if (dataCount < 1)
            {
                return null;       // 計算チェインが一件も登録されていない'
            }
            // A binary search from row 0, column 0 of the sheet finds the sheet's first entry, and
            // the walk ends at the next sheet.
            if (!xlsxCalcChain.calcChain.updated)
            {
                CT_c2 entryCell = new CT_c2();
                entryCell.ry = 0;
                entryCell.rx = 0;
                entryCell.internali = sheetIndex;       // シェアードなのでシートのみでチェック'

                int headIndex = xlsxCalcChain.calcChain.BinarySearch(entryCell, SearchMode.FindOfStartPos, xlsxCalcChain.calcChain.searchTable);
                // 見つからない場合の終了条件をそろえておく'    
                if (headIndex < 0)
                    return null;
                while (headIndex < dataCount)
                {
                    int telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[headIndex]).orgTblNo;
                    CT_c2 temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];
                    if (temp.internali != entryCell.internali)
                        break;
                    CT_c formulaCell = temp.formulaCell;
                    // Entries with rsx -1 are leftovers from a base that moved, as the comment
                    // below explains, so they are passed over.
                    if (formulaCell != null && formulaCell.f != null && formulaCell.f.internalsi == sharedIndex && formulaCell.f.rsx >= 0)
                    {
                        return formulaCell;
                    }
                    //cell.f.rsxが-1はシェアードの基準位置情報が更新されたため、
                    //計算木に残ってしまった情報で計算木の登録位置をクリアしている
                    headIndex += 1;
                }
                // 該当なしの場合はnullを返す'
            }
            else
            {
                // The direct scan checks the sheet id on every node, because mainNodeList is not
                // ordered by sheet.
                for (int i = 0; i < dataCount; i++)
                {
                    CT_c2 tempNode = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[i];
                    if (tempNode.internali != sheetIndex)
                        continue;
                    CT_c formulaCell = tempNode.formulaCell;
                    if (formulaCell != null && formulaCell.f != null && formulaCell.f.internalsi == sharedIndex && formulaCell.f.rsx >= 0)
                    {
                        return formulaCell;
                    }
                }
            }
            return null;
        }

        //シート名称に関連する情報の書き換え'
        internal bool CalcChainSheetCopy(CT_worksheet worksheet, int sourceSheetIndex)
        {
            // Adds calc chain entries for the new sheet in worksheet, mirroring every entry of the
            // source sheet with id sourceSheetIndex. Returns true whether or not anything was
            // copied.
            if (xlsxCalcChain == null)
            {
                return true;
            }
            SearchCalcChain(0, 0, 0, false, null);
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            if (dataCount < 1)
            {
                return true;
            }
            int newsheetIndex = worksheet.ownSheetIndex;
            CT_c2 entryCell = new CT_c2();
            entryCell.ry = 0;
            entryCell.rx = 0;
            entryCell.internali = sourceSheetIndex;
            // Finds the source sheet's first entry. A source sheet without formulas returns here.
            int i = xlsxCalcChain.calcChain.BinarySearch(entryCell, SearchMode.FindOfStartPos, xlsxCalcChain.calcChain.searchTable);
            if (i < 0)
                return true;

            // The source entries are collected first, because registering the new entries below
            // adds to the same chain that is being walked.
            List<CT_c2> solecData = new List<CT_c2>();
            for (; i < dataCount; i++)
            {
                int telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[i]).orgTblNo;
                CT_c2 temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];
                if (temp.internali != entryCell.internali)
                    break;
                solecData.Add(temp);
            }
            for (i = 0; i < solecData.Count; i++)
            {
                CT_c2 temp = solecData[i];
                // The copy has the same layout, so the formula cell sits at the same column and
                // row in the new sheet. A copied formula is re-parsed from its text before
                // registration.
                CT_c formulaCell = worksheet.sheetData.SelectCell(temp.rx, temp.ry);
                // シートのコピー直後は数式文字列は解析が必要'
                if (formulaCell != null && formulaCell.f != null)
                {
                    formulaCell.f.LoadCtrlString();
                }
                // Registers the position under the new sheet's index together with its cell.
                SearchCalcChain(temp.rx, temp.ry, newsheetIndex, false, formulaCell);
            }
            return true;
        }
        /// <summary>
        /// Asks every chained formula to update references to the sheet with id sheetIndex after a
        /// rename. Returns true whether or not a chain exists.
        /// </summary>
        internal bool CalcChainSheetNameChange(int sheetIndex)
        {
            if (xlsxCalcChain == null)
            {
                return true;
            }
            SearchCalcChain(0, 0, 0, false, null);
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            if (dataCount < 1)
            {
                return true;
            }
            for (int i = 0; i < dataCount; i++)
            {
                int telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[i]).orgTblNo;
                CT_c2 temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];
                if (temp.formulaCell != null && temp.formulaCell.f != null)
                {
                    temp.formulaCell.f.ChangeSheetName(sheetIndex);
                }
            }
            return true;
        }
        /// <summary>
        /// Copies the defined names that belong to the source sheet onto the copy at
        /// insertPosition, with their references moved from the source sheet id to the copy's id.
        /// Workbook-wide names whose first address is on the source sheet are copied as well.
        /// Returns false when the source name is not in sheetDataList.
        /// </summary>
        internal bool DefinedNameSheetCopy(string sourceSheetName, int insertPosition)
        {
            if (workbook.definedNames == null)
            {
                return true;
            }
            int searchTableMax = workbook.definedNames.GetMainChildCount();

            if (searchTableMax < 1)
            {
                return true;
            }

            // When the sorted name index is out of step with the node list, it is rebuilt before
            // new names are searched and created.
            if(searchTableMax != workbook.definedNames.searchTable.Count )
            {
                workbook.definedNames.SearchDefinedNameNo(null);
            }
            

            int sheetCountMax = sheetDataList.Count;

            int sourceSheetIndex = -1;
            int srcSheetIndex = -1;
            // Two results come from the match: the list position, which local names use, and the
            // sheet id, which addresses inside formulas use.
            for (int getSheetNumber = 0; getSheetNumber < sheetCountMax; getSheetNumber++)
            {
                if (String.Compare(sheetDataList[getSheetNumber].name, sourceSheetName) == 0)
                {
                    srcSheetIndex = getSheetNumber;
                    sourceSheetIndex = sheetDataList[getSheetNumber].worksheet.ownSheetIndex;
                    break;
                }
            }
            if (srcSheetIndex < 0)
                return false;
            // A negative position means the copy was appended, so it is the last sheet. This
            // relies on CreateNewSheet adding the copy before calling this method.
            if (insertPosition < 0)
                insertPosition = sheetCountMax - 1;

            // One key is reused for every copied name. createMode together with localSheetId makes
            // each search add the name as local to the copy's position.
            DefinedNameKey keyData = new DefinedNameKey();
            keyData.createMode = true;
            keyData.localSheetId = insertPosition;
            int insertIndex = sheetDataList[insertPosition].worksheet.ownSheetIndex;
            for (int i = 0; i < searchTableMax; i++)
            {
                CT_definedName item2 = (CT_definedName)workbook.definedNames.mainNodeList[i];
                if (item2 == null)
                    continue;

                // ウィンドウズ全てに対する処理
                if (item2.internalLocalSheetId == -1)
                {
                    // Workbook-wide names are copied only when their first address refers to the
                    // source sheet. Names with no readable address are skipped.
                    keyData.areas = item2.nodeValue;
                    keyData.name = XlsxBaseAttr.IsValid(item2.name) ? item2.name.value : "";
                    keyData.comment = XlsxBaseAttr.IsValid(item2.comment) ? item2.comment.value : "";

                    FormulaCtrl formulaCtrl = new FormulaCtrl();
                    formulaCtrl.AnalysString(keyData.areas, null, this);
                    int iFirstSheetNumber = 1;
                    int iFirstSx = -1;
                    int iFirstSy = -1;
                    int iFirstEx = -1;
                    int iFirstEy = -1;
                    bool b = formulaCtrl.GetFirstAddress(ref iFirstSheetNumber, ref iFirstSx, ref iFirstSy, ref iFirstEx, ref iFirstEy);
                    if (b == false || iFirstSheetNumber != sourceSheetIndex)
                        continue;
                    // Every reference to the source sheet id is replaced with the copy's id, and
                    // the result becomes the new name's formula text.
                    formulaCtrl.ChangeSheetId(sourceSheetIndex, insertIndex);
                    formulaCtrl.FlashString(ref keyData.areas);
                    workbook.definedNames.SearchDefinedNameNo(keyData);
                }

                // 固有シートに対する処理
                if (item2.internalLocalSheetId == srcSheetIndex)
                {
                    // Names local to the source are always copied, with references rewritten the
                    // same way.
                    keyData.areas = item2.nodeValue;
                    keyData.name = XlsxBaseAttr.IsValid(item2.name) ? item2.name.value : "";
                    keyData.comment = XlsxBaseAttr.IsValid(item2.comment) ? item2.comment.value : "";

                    FormulaCtrl formulaCtrl = new FormulaCtrl();
                    formulaCtrl.AnalysString(keyData.areas, null, this);
                    formulaCtrl.ChangeSheetId(sourceSheetIndex, insertIndex);
                    formulaCtrl.FlashString(ref keyData.areas);
                    workbook.definedNames.SearchDefinedNameNo(keyData);


                }

            }

            return true;
        }
        /// <summary>
        /// Removes the content type override for part name and marks the content types as changed.
        /// Returns false when name is null or has no override.
        /// </summary>
        internal bool RemoveOverride(string name)
        {
            if (name == null)
            {
                return false;
            }
            int idx = -1;
            CT_Override ct = contentTypes.SearchOverrideName(name, ref idx);
            if (ct == null)
                return false;
            contentTypes.RemoveChild(idx);
            contentTypes.SetModify();
            return true;
        }
        /// <summary>
        /// Maps a relationship type in the namespace chosen by isStrict to an XlsxRelationType and
        /// ORs one bit into flags. For example, a drawing type sets bit 0x0001 and returns Drawing.
        /// A type from another namespace, or a suffix not listed, returns Unknown and leaves flags
        /// unchanged.
        /// </summary>
        internal XlsxRelationType GetRelationType(string relationType, ref uint flags)
        {
            int offsetIndex = (!isStrict) ? "http://schemas.openxmlformats.org/officeDocument/2006/relationships/".Length : "http://purl.oclc.org/ooxml/officeDocument/relationships/".Length;
            // The prefix comparison ignores case, like the one in GetElementData, and the suffix
            // match in the switch is exact.
            if (String.Compare(relationType, 0, (!isStrict) ? "http://schemas.openxmlformats.org/officeDocument/2006/relationships/" : "http://purl.oclc.org/ooxml/officeDocument/relationships/", 0, offsetIndex, true) != 0)
                return XlsxRelationType.Unknown;

            string parseName = relationType.Substring(offsetIndex);

            switch (parseName)
            {
                case "drawing":
                    flags |= 0x0001u;
                    return XlsxRelationType.Drawing;
                case "ctrlProp":
                    flags |= 0x0200u;
                    return XlsxRelationType.CtrlProp;
                case "vmlDrawing":
                    flags |= 0x0400u;
                    return XlsxRelationType.VmlDrawing;
                case "chart":
                    flags |= 0x0008u;
                    return XlsxRelationType.Chart;
                case "pivotTable":
                    flags |= 0x0002u;
                    return XlsxRelationType.PivotTable;
                case "comments":
                    flags |= 0x0010u;
                    return XlsxRelationType.Comments;
                case "table":
                    flags |= 0x0004u;
                    return XlsxRelationType.Table;
                case "hyperlink":
                    flags |= 0x0020u;
                    return XlsxRelationType.Hyperlink;
                case "chartUserShapes":
                        flags |= 0x0800u;
                        return XlsxRelationType.ChartUserShapes;
            }
            return XlsxRelationType.Unknown;
        }
        /// <summary>
        /// Searches baseXlsxZip, which a prior GetElementData must have set.
        /// </summary>
        internal XmlsEntry SearchEntry(string prefix, string name)
        {
            return baseXlsxZip.Search(prefix, name);
        }
        /// <summary>
        /// Adds a binary entry to baseXlsxZip.
        /// </summary>
        internal XmlsEntry AppendEntry(string name, byte[] data, uint size)
        {
            XmlsEntry entry = baseXlsxZip.AppendBinaryEntry(name, data, size);
            return entry;
        }
        /// <summary>
        /// Adds an XML entry from docData. The final true is passed on to AppendXmlsEntry on every
        /// call from this class.
        /// </summary>
        internal XmlsEntry AppendEntry(string name, string namespaceURI, string docData)
        {
            return baseXlsxZip.AppendXmlsEntry(name, namespaceURI, docData, true);
        }
        internal XmlsEntry CopyEntry(string name, XmlsEntry sourceEntry)
        {
            return baseXlsxZip.CopyEntry(name, sourceEntry);
        }
        /// <summary>
        /// Returns the sheet at list position sheetNo, or null when the position is out of range or
        /// holds a placeholder whose worksheet was never loaded.
        /// </summary>
        internal XlsxSheetData SelectSheet(int sheetNo)
        {
            if (sheetNo < 0 || sheetNo >= sheetDataList.Count)
                return null;
            if (sheetDataList[sheetNo].worksheet == null)
                return null;
            return sheetDataList[sheetNo];
        }
        /// <summary>
        /// Looks a sheet up by name through searchTable, ignoring case. A doubled apostrophe, as in
        /// a quoted formula sheet name, counts as one, so "A''B" finds "A'B". Throws on a null
        /// name.
        /// </summary>
        internal XlsxSheetData SelectSheet(string sheetName)
        {
            XlsxSheetData sheetKey = new XlsxSheetData();
            sheetKey.name = sheetName;
            if (sheetName.Contains("'"))
            {
                char[] chars = new char[sheetName.Length];
                int j = 0;
                for (int i = 0; i < sheetName.Length; i++)
                {
                    chars[j++] = sheetName[i];
                    // Copies every character but skips the second of each apostrophe pair, so the
                    // new length j can be shorter than the input.
                    if (sheetName[i] == '\'' && i + 1 < sheetName.Length && sheetName[i + 1] == '\'') i++;
                }
                sheetKey.name = new string(chars, 0, j);
            }
            int idx = BinarySearch(sheetKey, SearchMode.FindOnly, searchTable);
            if (idx >= 0)
                return searchTable[idx];
            return null;
        }
        /// <summary>
        /// Finds a sheet by its sheetId-derived ownSheetIndex, which is not its tab position. It
        /// scans linearly and returns the first match or null.
        /// </summary>
        internal XlsxSheetData SelectSheetBySheetId(int sheetId)
        {
            int sheetMax = sheetDataList.Count;
            for (int i = 0; i < sheetMax; i++)
            {
                if (sheetDataList[i].worksheet != null && sheetDataList[i].worksheet.ownSheetIndex == sheetId)
                {
                    return sheetDataList[i];
                }
            }
            return null;
        }

        /// <summary>
        /// Returns a new table id one above the highest known id. The first call scans all
        /// xl/tables/table entries; later calls only increment the cache. For example, tables with
        /// ids 1 and 3 make it return 4, then 5. With no tables, it returns 1.
        /// </summary>
        internal int GetNextTableIdNo()
        {
            if (tableId_max >= 0)
                return ++tableId_max;
            string searchName = "xl/tables/table";
            int nameCount = searchName.Length;
            int entryCount = baseXlsxZip.xmlsEntry.Count;
            for (int i = 0; i < entryCount; i++)
            {
                XmlsEntry item = baseXlsxZip.xmlsEntry[i];
                // Entry names are matched by prefix, ignoring case.
                if (String.Compare(searchName, 0, item.fullName, 0, nameCount, true) != 0)
                    continue;
                XmlReaderSettings xrs = new XmlReaderSettings();
                xrs.IgnoreComments = true;
                xrs.IgnoreProcessingInstructions = true;
                // The table is parsed from the entry's stored bytes with a fresh reader attached
                // to that entry.
                item.xlsxXml.reader = XmlReader.Create(new MemoryStream(item.fileData), xrs);
                item.xlsxXml.Attach();
                // 名前空間の抽出'
                item.xlsxXml.namespaceURI = item.xlsxXml.reader.NamespaceURI;

                CT_table tabledata = new CT_table(item.xlsxXml.reader);
                int id = 0;
                // An id that does not parse counts as 0.
                int.TryParse(tabledata.id.value, out id);
                tabledata = null;
                if (tableId_max < id)
                    tableId_max = id;
            }
            // No tables at all, or only ids of 0 or below, start the counter at 0.
            if (tableId_max < 0)
                tableId_max = 0;
            return ++tableId_max;
        }

        /// <summary>
        /// Renames oldSheetName to newSheetName. Returns false for an invalid new name, a name held
        /// by another sheet, an unchanged name, or an old name that does not exist. A change that
        /// only differs in case is allowed. On success it updates calc chain formulas, defined
        /// names, the search index and the sheet names inside charts reached through drawings.
        /// </summary>
        internal bool RenameSheet(string oldSheetName, string newSheetName)
        {
            // シート名称の不正チェック'
            if (newSheetName != null)
            {
                if (XlsxShared.CheckSheetName(newSheetName) == 0)
                {
                    return false;
                }
            }

            // シート名称の存在チェック'
            XlsxSheetData newSheet = new XlsxSheetData();
            newSheet.name = newSheetName;
            // Name lookup ignores case, so a hit can be the sheet being renamed when only the case
            // differs.
            int searchNo = BinarySearch(newSheet, SearchMode.FindOnly, searchTable);
            if (searchNo >= 0)      // 変更するシート名が存在していた場合'
            {
                // An identical name is a no-op and reports false.
                if (String.Compare(oldSheetName, newSheetName) == 0)
                {       // 同じ名称の場合', 全く変更なし'           
                    return false;
                }
                // Names that differ beyond case mean another sheet already has the new name.
                if (String.Compare(oldSheetName, newSheetName, true) != 0)
                {   // 変更前のシートと大文字小文字の違い以外'
                    return false;
                }
                // 同じシート名でなければ（大文字小文字のみの変更であれば）成功とする'

            }
            // The key object is reused to find the sheet being renamed.
            newSheet.name = oldSheetName;
            searchNo = BinarySearch(newSheet, SearchMode.FindOnly, searchTable);
            if (searchNo < 0)
            {   // 変更前シートが存在しない場合の処理'
                return false;
            }
            XlsxSheetData item = searchTable[searchNo];

            // Formulas in the calc chain are told which sheet id is being renamed.
            CalcChainSheetNameChange(item.worksheet.ownSheetIndex);
            // 名称定義情報で固有のシートではないものに対する変更：'
            if (workbook.definedNames != null)
            {
                // The flag on the defined names names the sheet id under rename. It is reset to -1
                // once the new name is in place.
                workbook.definedNames.SetRenameFlag(item.worksheet.ownSheetIndex);
            }

            // searchToblからitemを一度パージし, サーチテーブルを再構築する'
            searchTable.RemoveAt(searchNo);
            // The item must leave searchTable before its name changes and be re-added afterwards,
            // so the sorted order by name stays valid.
            item.sheet.name.value = newSheetName;
            item.name = newSheetName;
            SortedAddChild(item, searchTable);

            item.sheet.SetModify();

            // 名称定義に対する処理を終了させる'
            if (workbook.definedNames != null)
            {
                workbook.definedNames.SetRenameFlag(-1);
            }

            // グラフ情報の名称変更を行う'

            XlsxBookData xlsxBookData = this;
            // 新しいシート名称を考慮したロングネームを作成しておく'
            string newSheetLongName = XlsxShared.GetSheetNameString(newSheetName);
            // Both names are turned into the form GetSheetNameString produces, which is what the
            // chart update receives.
            oldSheetName = XlsxShared.GetSheetNameString(oldSheetName);

            // Every sheet is checked, because a chart on any sheet can refer to the renamed one.
            // Only charts reached through a drawing relationship are updated.
            for (int i = 0; i < sheetDataList.Count; i++)
            {
                item = sheetDataList[i];
                CT_Relationships sheetRelationships = item.sheetRelationships;
                int itemMax = sheetRelationships != null ? sheetRelationships.GetMainChildCount() : 0;
                for (int getEntry = 0; getEntry < itemMax; getEntry++)
                {
                    CT_Relationship ctRelationship = (CT_Relationship)sheetRelationships.mainNodeList[getEntry];
                    uint flag = 0;
                    XlsxRelationType relationType = xlsxBookData.GetRelationType((string)ctRelationship.Type.value, ref flag);
                    if (relationType == XlsxRelationType.Drawing &&
                        item.xlsxDrawing != null && item.xlsxDrawing.drawingRelationships != null)
                    {
                        //drawingのリレーション
                        CT_Relationships drawingRelationships = item.xlsxDrawing.drawingRelationships;
                        int drImax = drawingRelationships.GetMainChildCount();
                        for (int wrloop = 0; wrloop < drImax; wrloop++)
                        {
                            CT_Relationship drawingRelation = (CT_Relationship)drawingRelationships.mainNodeList[wrloop];
                            // Drawing relationship targets are converted by RootPathConvert into
                            // package entry names before the search.
                            XmlsEntry subEntry = xlsxBookData.SearchEntry(null, XlsxShared.RootPathConvert(drawingRelation.Target.value, false));
                            uint drawingFlag = 0;
                            XlsxRelationType relationType2 = xlsxBookData.GetRelationType((string)drawingRelation.Type.value, ref drawingFlag);
                            if (subEntry != null && relationType2 == XlsxRelationType.Chart)
                            {
                                DirectChangeChart directChangeChart = new DirectChangeChart();
                                directChangeChart.ChangeSheetName(subEntry, xlsxBookData, newSheetLongName, oldSheetName);
                            }
                        }
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Deletes sheetCount sheets starting at position sheetNo. It returns false for a range
        /// outside the list, and otherwise reports whether any deleted sheet was found in
        /// searchTable. Each sheet is deleted in turn: defined names first, then calc chain entries
        /// over the full grid, the content type override, the workbook relationship, the related
        /// parts, the sheet entry, both list nodes, and finally the tab indexes.
        /// </summary>
        internal bool DeleteSheet(int sheetNo, int sheetCount)
        {
            bool moveItem = false;
            // For example, sheetNo 2 with sheetCount 3 needs at least 5 sheets.
            if (sheetNo < 0 || (sheetNo + sheetCount) > sheetDataList.Count)
            {
                return false;
            }
            for (int deleteSheetCount = 0; deleteSheetCount < sheetCount; deleteSheetCount++)
            {
                // Sheets are deleted from the last one backwards, so lower positions in the range
                // stay valid. sheetNo 1 with count 3 deletes positions 3, 2 and 1 in that order.
                int deleteSheetNo = sheetNo + sheetCount - deleteSheetCount - 1;
                XlsxSheetData xlsxSheetData = sheetDataList[deleteSheetNo];

                // 名称定義情報を削除              
                int wsheetNo = -1;
                if (workbook.definedNames != null)
                {
                    wsheetNo = -1;
                    // The defined-name position comes from the sheet node's relationship id and is
                    // taken before the node is removed further down.
                    workbook.sheets.SelectId(xlsxSheetData.sheet.r_id.value, ref wsheetNo);
                    if (wsheetNo >= 0)
                    {
                        workbook.definedNames.DeleteSheet(wsheetNo);
                    }
                }


                // 計算チェインの削除
                CalcChainClear(xlsxSheetData.worksheet, 0, 0, 16383, 1048575);

                // コンテントタイプの情報の削除
                RemoveOverride(xlsxSheetData.xmlsEntry.fullName);
                // The worksheet's workbook relationship is dropped, so the saved workbook rels no
                // longer point at the removed part.
                workbook.workbookRelationships.RemoveChild(xlsxSheetData.myOwnRelationship);
                // ■■ 対象シートのリレーションを解除'  

                if (xlsxSheetData.xlsxDrawing != null && xlsxSheetData.xlsxDrawing.relsXmlsEntry != null)
                {
                    // Modified drawing relationships are flushed before the related parts go away.
                    if (xlsxSheetData.xlsxDrawing.drawingRelationships.modify == true)
                        xlsxSheetData.xlsxDrawing.drawingRelationships.SetElementData(xlsxSheetData.xlsxDrawing.relsXmlsEntry, xlsxSheetData.xlsxDrawing.relsXmlsEntry.xlsxXml, xlsxSheetData.xlsxDrawing.relsXmlsEntry.xlsxXml.namespaceURI);
                }

                if (xlsxSheetData.relsXmlsEntry != null && xlsxSheetData.sheetRelationships != null)
                {
                    CT_Relationships ctRelationships = xlsxSheetData.sheetRelationships;
                    int ctRelationshipsMax = ctRelationships.GetMainChildCount();
                    // Each related part loses its content type override and, through
                    // DeleteRelation, the parts it links to in turn. Every node is nulled and the
                    // list cleared afterwards.
                    for (int cancelRelation = 0; cancelRelation < ctRelationshipsMax; cancelRelation++)
                    {
                        CT_Relationship ctRelationship = (CT_Relationship)ctRelationships.mainNodeList[cancelRelation];
                        // ハイパーリンク情報の場合はスキップ'
                        if (XlsxBaseAttr.IsValid(ctRelationship.TargetMode) && ctRelationship.TargetMode.value != null)
                        {
                            // External targets, such as hyperlinks, have no part in the package,
                            // so only the relationship node is dropped.
                            if (String.Compare(ctRelationship.TargetMode.value, "External") == 0)
                            {
                                ctRelationships.mainNodeList[cancelRelation] = null;
                                continue;
                            }
                        }

                        // Relationship targets are converted by RootPathConvert into package entry
                        // names before the search.
                        XmlsEntry subEntry = SearchEntry(null, XlsxShared.RootPathConvert(ctRelationship.Target.value, false));
                        if (subEntry != null)
                        {
                            RemoveOverride(subEntry.fullName);

                            // The part's own rels file name is derived, and DeleteRelation removes
                            // whatever that file points to.
                            InternalFileName internalFileName = new InternalFileName(subEntry.fullName);
                            internalFileName.GetRelationsipsFileName();
                            DeleteRelation(internalFileName);
                            // In image-keeping mode, parts reached through the transitional image
                            // relationship type stay in the zip and only the node is dropped.
                            if( imageFileNonDeleteMode &&
                                ctRelationship.Type.value != null &&
                                String.Compare("http://schemas.openxmlformats.org/officeDocument/2006/relationships/image", ctRelationship.Type.value) == 0
                            )
                            {
                                ctRelationships.mainNodeList[cancelRelation] = null;
                                continue;
                            }
                            // The entry's data is released before the entry is taken out of the
                            // zip.
                            subEntry.fileData = null;
                            baseXlsxZip.Remove(subEntry);
                        }
                        ctRelationships.mainNodeList[cancelRelation] = null;
                    }
                    // The relationship list is emptied and marked changed, and the sheet's rels
                    // entry is then removed from the zip.
                    ctRelationships.mainNodeList.Clear();
                    ctRelationships.SetModify();

                    // [Content_Types].xml情報の削除'
                    baseXlsxZip.Remove(xlsxSheetData.relsXmlsEntry);

                    // The reference is cleared once the rels entry has left the zip.
                    xlsxSheetData.relsXmlsEntry = null;
                }
                // [Content_Types].xml情報の削除'
                baseXlsxZip.Remove(xlsxSheetData.xmlsEntry);
                // workブックのシートを削除'
                sheetDataList.RemoveAt(deleteSheetNo);
                // Removing at the same index as sheetDataList keeps the two lists aligned.
                // searchTable is searched by reference, because its order is by name.
                workbook.sheets.RemoveChild(deleteSheetNo);

                // 検索テーブルから該当するシートの情報を削除'
                int itemMax1 = searchTable.Count;
                // The search is by reference, because searchTable is ordered by name rather than
                // by position.
                for (int match = 0; match < itemMax1; match++)
                {
                    if (xlsxSheetData == searchTable[match])
                    {
                        searchTable.RemoveAt(match);
                        moveItem = true;
                        break;
                    }
                }

                xlsxSheetData = null;

                // シートの選択情報を変更する'
                int activeSheet = GetActiveSheet();
                // Tabs after the deleted one move back by one. For example, with active tab 3 and
                // position 1 deleted, the active tab becomes 2. Tab 0 never moves below 0.
                if (activeSheet > 0 && deleteSheetNo <= activeSheet)
                    SetActiveSheet(--activeSheet);
                int firstSheet = GetFirstSheet();
                if (firstSheet > 0 && deleteSheetNo <= firstSheet)
                    SetFirstSheet(--firstSheet);
            }
            if (moveItem)
            {
                workbook.sheets.SetModify();
            }
            // True only when at least one deleted sheet was found in searchTable. The sheet list
            // is marked modified in that case.
            return moveItem;
        }
        /// <summary>
        /// Resolves the name with SelectSheet, so the name is matched ignoring case and doubled
        /// apostrophes are collapsed. The sheet's position is then found by reference, and exactly
        /// that one sheet is deleted.
        /// </summary>
        internal bool DeleteSheet(string sheetName)
        {
            XlsxSheetData removeData = SelectSheet(sheetName);
            if (removeData == null)
                return false;
            int sheetCount = sheetDataList.Count;
            for (int i = 0; i < sheetCount; i++)
            {
                if (removeData == sheetDataList[i])
                {
                    return DeleteSheet(i, 1);
                }
            }
            // シートに削除エントリがない場合'
            return false;
        }
        /// <summary>
        /// Removes every part listed in the rels file of internalFileName, following each part's
        /// own rels recursively, and then removes the rels entry itself. Returns false when there
        /// is no rels file, which is where the recursion ends for parts without relationships. The
        /// same internalFileName object is renewed for each target.
        /// </summary>
        internal bool DeleteRelation(InternalFileName internalFileName)
        {
            // 必要なrelationsipsファイルを取得する', '_rels', fileName, '.rels'
            XmlsEntry relsEntry = SearchEntry(null, internalFileName.GetRelationsipsFileName());
            if (relsEntry == null)
            {
                return false;
            }
            // 取得したrelationsipsファイルを展開する'
            if (relsEntry.xlsxXml.reader.NodeType == XmlNodeType.EndElement)
            {
                // A reader already positioned on an end element has been read to the end, so a
                // fresh reader is built over the entry's stored bytes before parsing.
                XmlReaderSettings xrs;
                xrs = new XmlReaderSettings();
                xrs.IgnoreComments = true;
                xrs.IgnoreProcessingInstructions = true;
                relsEntry.xlsxXml.reader = XmlReader.Create(new MemoryStream(relsEntry.fileData), xrs);
                relsEntry.xlsxXml.Attach();
                // 名前空間の抽出'
                relsEntry.xlsxXml.namespaceURI = relsEntry.xlsxXml.reader.NamespaceURI;

            }

            CT_Relationships relations = new CT_Relationships(relsEntry.xlsxXml.reader);
            int relationsMax = relations.GetMainChildCount();
            for (int deleteRelation = 0; deleteRelation < relationsMax; deleteRelation++)
            {
                CT_Relationship item = (CT_Relationship)relations.mainNodeList[deleteRelation];

                // ハイパーリンク情報の場合はスキップ'
                if (XlsxBaseAttr.IsValid(item.TargetMode) && item.TargetMode.value != null)
                {
                    // External targets are not parts, so only the node is dropped.
                    if (String.Compare(item.TargetMode.value, "External") == 0)
                    {
                        relations.mainNodeList[deleteRelation] = null;
                        continue;
                    }
                }
                // The target is resolved relative to the current part before the entry search.
                internalFileName.ReNewFileName(item.Target.value);
                XmlsEntry subEntry = SearchEntry(null, internalFileName.fileName);
                if (subEntry != null)
                {
                    RemoveOverride(subEntry.fullName);
                    // The target's own relationships are removed first, depth first, before the
                    // target itself.
                    DeleteRelation(internalFileName);
                    // Image parts stay in the package in image-keeping mode, as in DeleteSheet.
                    if( imageFileNonDeleteMode && 
                        item.Type.value != null && 
                        String.Compare( "http://schemas.openxmlformats.org/officeDocument/2006/relationships/image", item.Type.value) == 0
                     )
                    {
                        relations.mainNodeList[deleteRelation] = null;
                        continue;
                    }
                     
                    subEntry.fileData = null;
                    baseXlsxZip.Remove(subEntry);
                }
                relations.mainNodeList[deleteRelation] = null;
            }
            // The parsed relationships are discarded, and the rels entry is then removed from the
            // zip.
            relations.mainNodeList.Clear();
            relations = null;

            // [Content_Types].xml情報の削除'
            baseXlsxZip.Remove(relsEntry);
            return true;
        }
        internal int GetSheetCount()
        {
            return sheetDataList.Count;
        }
        /// <summary>
        /// Reads the active tab position from the first book view. Returns -1 without any book view
        /// and 0 when activeTab is absent or does not parse.
        /// </summary>
        internal int GetActiveSheet()
        {
            if (workbook.bookViews == null)
                return -1;
            if (workbook.bookViews.GetMainChildCount() < 1)
                return -1;
            CT_workbookView ctWorkbookView = (CT_workbookView)workbook.bookViews.GetFirstChild();
            if (ctWorkbookView.activeTab == null)
            {
                return 0;
            }
            int sheetNo = 0;
            int.TryParse(ctWorkbookView.activeTab.value, out sheetNo);
            return sheetNo;
        }
        /// <summary>
        /// Sets the active tab of the first book view to list position sheetNo. Returns false
        /// without a book view or for a position outside the sheet list. Writing a value that is
        /// already present returns true without marking anything modified.
        /// </summary>
        internal bool SetActiveSheet(int sheetNo)
        {
            if (workbook.bookViews == null)
                return false;
            if (workbook.bookViews.GetMainChildCount() < 1)
                return false;
            CT_workbookView ctWorkbookView = (CT_workbookView)workbook.bookViews.GetFirstChild();
            if (sheetNo < 0 || sheetNo >= GetSheetCount())
                return false;
            if (!XlsxBaseAttr.IsValid(ctWorkbookView.activeTab))
                ctWorkbookView.activeTab = new XlsxBaseAttr();
            int sheetId = 0;
            int.TryParse(ctWorkbookView.activeTab.value, out sheetId);
            if(sheetId == sheetNo && ctWorkbookView.activeTab.value != null)
                return true;
            ctWorkbookView.activeTab.value = sheetNo.ToString();
            // LearnAttribute registers the attribute on the view, so it is serialised with the new
            // value.
            ctWorkbookView.LearnAttribute("activeTab", null, ctWorkbookView.activeTab, true, -1);
            ctWorkbookView.SetModify();
            return true;
        }
        /// <summary>
        /// Reads the first visible tab position, or 0 when there is no book view or the value is
        /// missing. It creates an empty firstSheet attribute when none exists. SetFirstSheet reads
        /// that attribute without creating it, so this getter must have run before it.
        /// </summary>
        internal int GetFirstSheet()
        {
            if (workbook.bookViews == null)
                return 0;
            if (workbook.bookViews.GetMainChildCount() < 1)
                return 0;
            CT_workbookView ctWorkbookView = (CT_workbookView)workbook.bookViews.GetFirstChild();
            if (!XlsxBaseAttr.IsValid(ctWorkbookView.firstSheet))
                ctWorkbookView.firstSheet = new XlsxBaseAttr();
            int sheetNo = 0;
            int.TryParse(ctWorkbookView.firstSheet.value, out sheetNo);
            return sheetNo;
        }
        /// <summary>
        /// Sets the first visible tab of the first book view. Returns false without a book view or
        /// for a position outside the sheet list. An unchanged, present value returns true without
        /// marking the view modified.
        /// </summary>
        internal bool SetFirstSheet(int sheetNo)
        {
            if (workbook.bookViews == null)
                return false;
            if (workbook.bookViews.GetMainChildCount() < 1)
                return false;
            CT_workbookView ctWorkbookView = (CT_workbookView)workbook.bookViews.GetFirstChild();
            if (sheetNo < 0 || sheetNo >= GetSheetCount())
                return false;
            int sheetId = 0;
            int.TryParse(ctWorkbookView.firstSheet.value, out sheetId);
            if (sheetId == sheetNo && ctWorkbookView.firstSheet.value != null)
                return true;
            ctWorkbookView.firstSheet.value = sheetNo.ToString();
            ctWorkbookView.LearnAttribute("firstSheet", null, ctWorkbookView.firstSheet, true, -1);
            ctWorkbookView.SetModify();
            return true;
        }
        /// <summary>
        /// Sets name and size on fonts 0 and 1 of the style sheet. Returns false when either font
        /// is missing, when the size is outside 0..409, or when nothing is requested. A null name
        /// keeps the names, and a size of 0 keeps the sizes. Setting a name removes each font's
        /// scheme, so the theme no longer overrides it.
        /// </summary>
        internal bool SetDefaultFont(string fontName, double fontPoint)
        {
            CT_font ctFont = GetFont(0);
            CT_font ctFont14 = GetFont(1);
            if (fontPoint < 0 || fontPoint > 409)
                return false;
            if (ctFont == null || ctFont14 == null)
                return false;
            bool update = false;
            if (fontName != null)
            {
                ctFont.name.val.value = fontName;
                ctFont14.name.val.value = fontName;
                ctFont.fontKey.name = ctFont.name.val.value;
                ctFont14.fontKey.name = ctFont14.name.val.value;
                ctFont.DeleteScheme();  // 基本フォントを設定する場合、scheme="minor"は削除する
                ctFont14.DeleteScheme();// 基本フォントを設定する場合、scheme="minor"は削除する
                update = true;
                ctFont.SetModify();
            }
            if (fontPoint > 0)
            {
                ctFont.sz.val.value = fontPoint.ToString(CultureInfo.InvariantCulture);
                // Font 1 gets half the size, rounded up for odd sizes. For example, 11 gives (11 +
                // 1) / 2 = 6, and 10.5 gives 5.75. The font keys are updated with the same values.
                ctFont14.sz.val.value = ((fontPoint + 1) / 2).ToString(CultureInfo.InvariantCulture);
                ctFont.fontKey.attr.sz = fontPoint;
                ctFont14.fontKey.attr.sz = ((fontPoint + 1) / 2);
                update = true;
            }
            if (update)
            {
                ctFont.SetModify();
            }
            if (!update)
                return false;
            return true;
        }

        /// <summary>
        /// Returns the workbook's fileVersion element, or null before a workbook is loaded or when
        /// it has none.
        /// </summary>
        internal CT_fileVersion GetFileVersion()
        {
            if (workbook != null)
                return workbook.fileVersion;
            return null;
        }

        /// <summary>
        /// Returns the major application version from the app properties, such as "16" from
        /// "16.0300", or null without an app part. A value with no dot, or with the dot first, is
        /// returned unchanged.
        /// </summary>
        internal string GetAppVersion()
        {
            if (app != null)
            {
                string appVersion = app.appVersion.nodeValue;
                if (appVersion.IndexOf(".") > 0)
                    appVersion = appVersion.Substring(0, appVersion.IndexOf("."));
                return appVersion;
            }
            return null;
        }

        /// <summary>
        /// Returns the number of cell formats, or -1 without styles or cellXfs. The font, number
        /// format, defined name and palette counts below follow the same -1 rule.
        /// </summary>
        internal int GetXfCount()
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.cellXfs != null)
            {
                return xlsxStyles.styleSheet.cellXfs.GetMainChildCount();
            }
            return -1;
        }
        internal int GetFontCount()
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.fonts != null)
            {
                return xlsxStyles.styleSheet.fonts.GetMainChildCount();
            }
            return -1;
        }
        internal int GetNumFmtCount()
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.numFmts != null)
            {
                return xlsxStyles.styleSheet.numFmts.GetMainChildCount();
            }
            return -1;
        }
        internal int GetDefinedNameCount()
        {
            if (workbook.definedNames != null)
            {
                return workbook.definedNames.GetMainChildCount();
            }
            return -1;
        }

        /// <summary>
        /// Switches whether image parts survive sheet and relationship deletion; see
        /// imageFileNonDeleteMode.
        /// </summary>
        internal void SetImageFileNonDeleteMode(bool mode)
        {
            imageFileNonDeleteMode = mode;
            return;
        }

        internal int GetPaletteCount()
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.colors != null && xlsxStyles.styleSheet.colors.indexedColors != null)
            {
                return xlsxStyles.styleSheet.colors.indexedColors.GetMainChildCount();
            }
            return -1;
        }

        /// <summary>
        /// Creates the styles part on first use, and then returns cell format xfno or null when it
        /// is out of range. The lookups below return null in the same way but never create styles.
        /// </summary>
        internal CT_xf GetXf(int xfno)
        {
            if (xlsxStyles == null)
            {
                CreateNewStyles();
            }
            if (xfno >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.cellXfs != null && xfno < xlsxStyles.styleSheet.cellXfs.GetMainChildCount())
            {
                return (CT_xf)xlsxStyles.styleSheet.cellXfs.mainNodeList[xfno];
            }
            return null;
        }
        internal CT_dxf Getdxf(int xfno)
        {
            if (xfno >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.dxfs != null && xfno < xlsxStyles.styleSheet.dxfs.GetMainChildCount())
            {
                return (CT_dxf)xlsxStyles.styleSheet.dxfs.mainNodeList[xfno];
            }
            return null;
        }

        internal CT_border GetBorder(int borderId)
        {
            if (borderId >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.borders != null && borderId < xlsxStyles.styleSheet.borders.GetMainChildCount())
            {
                return (CT_border)xlsxStyles.styleSheet.borders.mainNodeList[borderId];
            }
            return null;
        }
        internal CT_font GetFont(int fontId)
        {
            if (fontId >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.fonts != null && fontId < xlsxStyles.styleSheet.fonts.GetMainChildCount())
            {
                return (CT_font)xlsxStyles.styleSheet.fonts.mainNodeList[fontId];
            }
            return null;
        }
        internal CT_fill GetFill(int fillId)
        {
            if (fillId >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.fills != null && fillId < xlsxStyles.styleSheet.fills.GetMainChildCount())
            {
                return (CT_fill)xlsxStyles.styleSheet.fills.mainNodeList[fillId];
            }
            return null;
        }
        internal CT_cellStyle GetCellStyle(int cellStyleId)
        {
            if (cellStyleId >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.cellStyles != null && cellStyleId < xlsxStyles.styleSheet.cellStyles.GetMainChildCount())
            {
                return (CT_cellStyle)xlsxStyles.styleSheet.cellStyles.mainNodeList[cellStyleId];
            }
            return null;
        }

        /// <summary>
        /// Returns the larger of the two string counts that the shared string table keeps, or 0
        /// without a table.
        /// </summary>
        internal int GetSharedStringCount()
        {
            if (xlsxSharedStrings == null || xlsxSharedStrings.sst == null)
                return 0;
            int count = xlsxSharedStrings.sst.GetMainChildCount();
            int sstCount = xlsxSharedStrings.sst.sst.mainNodeList.Count;
            if (count < sstCount)
                return sstCount;
            return count;
        }

        /// <summary>
        /// Returns the text of shared string index, or null when it cannot be found. An index
        /// beyond the parsed nodes is looked up in the secondary string store: first by list
        /// position, then through the index dictionary, and as a last resort by a linear scan of
        /// the value dictionary.
        /// </summary>
        internal string GetSharedString(int index)
        {
            if (xlsxSharedStrings == null || xlsxSharedStrings.sst == null)
                return null;
            if (index < 0)
                return null;
            if (index >= xlsxSharedStrings.sst.GetMainChildCount())
            {
                if (index >= xlsxSharedStrings.sst.sst.sortedDictionary.Count)
                    return null;
                // The list and the index dictionary are used only when their counts equal the
                // value dictionary's, and so are in step with it.
                if (xlsxSharedStrings.sst.sst.mainNodeList.Count == xlsxSharedStrings.sst.sst.sortedDictionary.Count)
                    return xlsxSharedStrings.sst.sst.mainNodeList[index].s;
                if (xlsxSharedStrings.sst.sst.sortedIndexDictionary.Count == xlsxSharedStrings.sst.sst.sortedDictionary.Count)
                    return xlsxSharedStrings.sst.sst.sortedIndexDictionary[index].s;
                foreach (var item in xlsxSharedStrings.sst.sst.sortedDictionary)
                {
                    if (item.Value == index)
                        return item.Key.s;
                }
                return null;
            }
            CT_si child = (CT_si)xlsxSharedStrings.sst.mainNodeList[index];
            // A non-zero vMode means a stored plain value is returned as it is.
            if (child.vMode > 0)
            {
                return child.vValue;
            }
            if (child.t != null)
            {
                return child.t.nodeValue;
            }
            // A string without plain text is rich text, and the result joins the text of each run
            // in order. For example, runs "ab" and "cd" give "abcd". Children that are not runs
            // are skipped.
            int childCount = child.childNodeList.Count;
            if (childCount == 0)
                return null;
            StringBuilder builder = new StringBuilder();
            for (int i = 0; i < childCount; i++)
            {
                XlsxBase item = child.childNodeList[i];
                if (item != null && item.customClass != null)
                {
                    if (item.customClass.nodeName == null || String.Compare(item.customClass.nodeName, "r") == 0)
                    {
                        CT_r ctR = (CT_r)item.customClass;
                        if (ctR.t != null && ctR.t.nodeValue != null)
                            builder.Append(ctR.t.nodeValue);
                    }
                }
            }
            return builder.ToString();
        }
        internal CT_numFmt GetNumFmt(int index)
        {
            if (index >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.numFmts != null)
            {
                if (index < xlsxStyles.styleSheet.numFmts.GetMainChildCount())
                    return (CT_numFmt)xlsxStyles.styleSheet.numFmts.mainNodeList[index];
                return null;
            }
            return null;
        }
        /// <summary>
        /// Finds a custom number format by id. Returns null for ids of 0 or below, without styles,
        /// or without numFmts. Lists with fewer than 10 entries are scanned first. Any id not found
        /// there, and every id in a longer list, goes to the indexed SearchNumFmtNo.
        /// </summary>
        internal CT_numFmt GetNumFmtId(int numFmtId)
        {
            if (numFmtId <= 0 || xlsxStyles == null || xlsxStyles.styleSheet.numFmts == null)
                return null;
            int numFmtMax = xlsxStyles.styleSheet.numFmts.GetMainChildCount();
            if (numFmtMax < 10)
            {
                for (int numFmt = 0; numFmt < numFmtMax; numFmt++)
                {
                    CT_numFmt ctNumFmt = (CT_numFmt)xlsxStyles.styleSheet.numFmts.mainNodeList[numFmt];
                    if(ctNumFmt.internalNumFmtId == numFmtId) 
                    {
                        return ctNumFmt;
                    }
                }
            }
            NumFmtKey item = new NumFmtKey();
            item.numFmtId = numFmtId;
            int index = xlsxStyles.styleSheet.numFmts.SearchNumFmtNo(item);
            if (index >= 0)
                return (CT_numFmt)xlsxStyles.styleSheet.numFmts.mainNodeList[index];

            return null;
        }

        internal CT_definedName GetDefinedName(int index)
        {
            if (index >= 0 && workbook.definedNames != null)
            {
                if (index < workbook.definedNames.GetMainChildCount())
                {
                    return (CT_definedName)workbook.definedNames.mainNodeList[index];
                }
                return null;
            }
            return null;
        }
        /// <summary>
        /// Splits refString at its last '!' into a sheet part and an area part, for example
        /// "Sheet1!A1:B2" into "Sheet1" and "A1:B2", and parses the area into refValue. sheetNo
        /// becomes the sheet's tab position, and it stays -1 when there is no sheet part or the
        /// name is unknown. The return value is the area parse result only.
        /// </summary>
        internal bool GetRefValue(string refString, XlsxRefValue refValue)
        {
            string sheetRef = refString;
            int lastBackNo = refString.LastIndexOf('!');
            string areaRef = refString;
            refValue.isInvalidSheetName = false;
            refValue.sheetNo = -1;
            if (lastBackNo >= 0)
            {
                sheetRef = refString.Substring(0, lastBackNo);
                areaRef = refString.Substring(lastBackNo + 1);
                XlsxSheetData item = new XlsxSheetData();
                item.name = sheetRef;
                int sheetNo = BinarySearch(item, SearchMode.FindOnly, searchTable);
                if (sheetNo >= 0)
                {
                    refValue.isInvalidSheetName = false;
                    // The name lookup ignores case and does not collapse doubled apostrophes. The
                    // tab position comes from sheetDataList.
                    refValue.sheetNo = sheetDataList.IndexOf(searchTable[sheetNo]);
                }
            }
            return XlsxShared.A1toXYW(areaRef, ref refValue.sx, ref refValue.sy, ref refValue.ex, ref refValue.ey, ref refValue.sflg, ref refValue.eflg);
        }
        internal CT_rgbColor GetPalette(int index)
        {
            if (index >= 0 && xlsxStyles != null && xlsxStyles.styleSheet.colors != null && xlsxStyles.styleSheet.colors.indexedColors != null)
            {
                if (index < xlsxStyles.styleSheet.colors.indexedColors.GetMainChildCount())
                {
                    return (CT_rgbColor)xlsxStyles.styleSheet.colors.indexedColors.mainNodeList[index];
                }
                return null;
            }
            return null;
        }

        /// <summary>
        /// Orders sheets by name, ignoring case and using the current culture's rules. This
        /// ordering is what makes sheet names unique regardless of case.
        /// </summary>
        internal override int ChildCompare(XlsxSheetData item1, XlsxSheetData item2)
        {
            XlsxSheetData child1 = item1;
            XlsxSheetData child2 = item2;
            return String.Compare(child1.name, child2.name, true);
        }
        /// <summary>
        /// This and the following Search methods delegate to the matching style collection and
        /// return -1 when that collection is missing. SearchNumFmtNo instead creates an empty
        /// numFmts collection first.
        /// </summary>
        internal int SearchXfNo(XFKey xfKey)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.cellXfs != null)
            {
                return xlsxStyles.styleSheet.cellXfs.SearchXfNo(xfKey);
            }
            return -1;
        }
        internal int SearchCellStyleXfNo(XFKey xfKey)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.cellStyleXfs != null)
            {
                return xlsxStyles.styleSheet.cellStyleXfs.SearchXfNo(xfKey);
            }
            return -1;
        }
        internal int SearchBorderNo(BorderKey borderKey)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.borders != null)
            {
                return xlsxStyles.styleSheet.borders.SearchBorderNo(borderKey);
            }
            return -1;
        }
        internal int SearchFontNo(FontKey fontKey)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.fonts != null)
            {
                return xlsxStyles.styleSheet.fonts.SearchFontNo(fontKey);
            }
            return -1;
        }
        internal int SearchCellStyleNo(CellStyleKey cellStyleKey)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.cellStyles != null)
            {
                return xlsxStyles.styleSheet.cellStyles.SearchCellStyleNo(cellStyleKey);
            }
            return -1;
        }
        internal int SearchFillNo(FillKey fillKey)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.fills != null)
            {
                return xlsxStyles.styleSheet.fills.SearchFillNo(fillKey);
            }
            return -1;
        }
        internal int SearchNumFmtNo(NumFmtKey numFmtKey)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet != null)
            {
                if (xlsxStyles.styleSheet.numFmts == null)
                {
                    xlsxStyles.styleSheet.numFmts = xlsxStyles.styleSheet.CreateNumFmts();
                }
                return xlsxStyles.styleSheet.numFmts.SearchNumFmtNo(numFmtKey);
            }
            return -1;
        }
        /// <summary>
        /// Finds or, depending on the key, creates a defined name. A missing definedNames
        /// collection is created first and inserted right after the sheets element, because
        /// workbook child elements must follow the schema order.
        /// </summary>
        internal int SearchDefinedNameNo(DefinedNameKey definedNameKey)
        {
            if (workbook.definedNames == null)
            {
                //名称定義情報Ｎｏ生成'
                workbook.definedNames = new CT_definedNames();
                workbook.definedNames.SetParent(workbook, "definedNames");
                // 名称定義情報位置を求めてここに挿入'
                for (int i = 0; i < workbook.childNodeList.Count; i++)
                {
                    // 正規の順序で挿入（sheetsの後ろに挿入）'
                    if (String.Compare(workbook.childNodeList[i].nodeName, "sheets") == 0)
                    {
                        workbook.childNodeList.Insert(i + 1, workbook.definedNames);
                        break;
                    }
                }
            }
            if (workbook.definedNames != null)
            {
                return workbook.definedNames.SearchDefinedNameNo(definedNameKey);
            }
            return -1;
        }
        internal int SearchTableStyleNo(string s)
        {
            if (xlsxStyles != null && xlsxStyles.styleSheet.tableStyles != null)
            {
                return xlsxStyles.styleSheet.tableStyles.SearchTableStyleNo(s);
            }
            return -1;
        }
        /// <summary>
        /// Creates the shared string part on first use, then searches or adds the string s.
        /// </summary>
        internal int SearchStringNo(string s)
        {
            if (xlsxSharedStrings == null)
            {
                CreateNewSharedStrings();
            }
            if (xlsxSharedStrings != null && xlsxSharedStrings.sst != null)
            {
                return xlsxSharedStrings.sst.SearchStringNo(s);
            }
            return -1;
        }
        /// <summary>
        /// Forwards to the calc chain, creating the chain on first use. When the chain was unsorted
        /// before the call, InitFormulaMatrixCtrl then binds every sorted entry to its cell. Other
        /// methods in this class depend on that binding when they read formulaCell.
        /// </summary>
        internal int SearchCalcChain(int sx, int sy, int sheetNo, bool deleteMode, CT_c entryCell)
        {
            if (xlsxCalcChain == null)
            {
                CreateNewCalcChain();
            }
            int index = -1;
            if (xlsxCalcChain != null && xlsxCalcChain.calcChain != null)
            {
                bool b = xlsxCalcChain.calcChain.sorted;
                index = xlsxCalcChain.calcChain.SearchCalcChain(sx, sy, sheetNo, deleteMode, entryCell);
                if (!b)
                {
                    InitFormulaMatrixCtrl();
                }

            }
            return index;
        }

        /// <summary>
        /// Deletes the cached result of every chained formula cell and marks those cells modified.
        /// Returns false when the book has no calc chain. The chain is sorted and bound first.
        /// </summary>
        internal bool InitFormulaAnswer()
        {
            if (xlsxCalcChain == null)
            {
                return false;
            }
            bool b;
            if (xlsxCalcChain.calcChain != null)
            {
                // ソートの状態を取得してから検索し、未ソートだった場合は数式情報を初期化する
                b = xlsxCalcChain.calcChain.sorted;
                xlsxCalcChain.calcChain.SearchCalcChain(0, 0, 0, false, null);
                if (!b)
                {
                    InitFormulaMatrixCtrl();
                }
            }
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            if (dataCount < 1)
            {
                return true;
            }
            for (int i = 0; i < dataCount; i++)
            {
                int telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[i]).orgTblNo;
                CT_c2 temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];

                // Only cells with both a formula and a stored value are touched.
                if (temp.formulaCell != null && temp.formulaCell.f != null && temp.formulaCell.v != null)
                {
                    temp.formulaCell.DeleteV();
                    if (!temp.formulaCell.modify)
                    {
                        temp.formulaCell.SetModify();
                    }
                }
            }
            return true;
        }
        // 強制再計算フラグをセットする'
        // 次回Open時に再計算を行うように要請'
        internal bool FullCalcOnLoad()
        {
            // Sets fullCalcOnLoad="1" on calcPr, which asks a spreadsheet application to
            // recalculate every formula when it opens the file. The attribute is created when
            // missing.
            if (!XlsxBaseAttr.IsValid(workbook.calcPr.fullCalcOnLoad))
            {
                workbook.calcPr.fullCalcOnLoad = new XlsxBaseAttr();
            }
            workbook.calcPr.LearnAttribute("fullCalcOnLoad", "1", workbook.calcPr.fullCalcOnLoad, true, -1);
            if (!workbook.calcPr.modify)
            {
                workbook.calcPr.SetModify();
            }
            return true;
        }

        // 計算チェインの数式obj(via: この先順にオブジェクト：　＝ CT_c object⇒cellの内部変数f ＝ CT_f object'
        // になるまで、連想配列を支えるベクタメモリを利用し、ツリーの途中に検索動作を支えるオブジェクトを'
        // 初期化することを行う。'
        private bool InitFormulaMatrixCtrl()
        {
            // Binds each sorted calc chain entry to its cell. The cell is looked up by column and
            // row on the sheet with the entry's id, and its formula is parsed into its control
            // form. An entry with no cell at that position gets null.
            int dataCount = xlsxCalcChain.calcChain.searchTable.Count;
            if (dataCount < 1) return true;

            // 上位オブジェクト情報のキャッシュ'
            int lastSheetNo = -1;
            XlsxSheetData item = null;
            for (int i = 0; i < dataCount; i++)
            {
                int telNo = ((CT_c2)xlsxCalcChain.calcChain.searchTable[i]).orgTblNo;
                CT_c2 temp = (CT_c2)xlsxCalcChain.calcChain.mainNodeList[telNo];
                // The sheet lookup is repeated only when the sheet id changes. Entries of a sheet
                // id that matches no sheet are skipped, and for such entries the lookup runs again
                // each time.
                if (temp.internali != lastSheetNo)
                {
                    item = SelectSheetBySheetId((int)temp.internali);
                }
                if (item == null)
                {
                    continue;
                }
                lastSheetNo = (int)temp.internali;
                CT_c cell = item.worksheet.sheetData.SelectCell(temp.rx, temp.ry);
                if (cell != null && cell.f != null)
                {
                    cell.f.LoadCtrlString();
                }
                // Stores the cell on the entry. The calc chain methods above read formulas through
                // this reference instead of searching the sheet again.
                temp.formulaCell = cell;
            }
            return true;
        }
    }
}

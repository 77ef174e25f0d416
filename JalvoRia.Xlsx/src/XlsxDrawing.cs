/*
 * Reads one worksheet drawing part into an element tree (wsDr) and flattens its anchored objects
 * into drawValueList, with one XlsxDrawValue per picture, shape, connector, graphic frame or
 * group, and group members are visited recursively at a greater depth. LoadRelationships has to
 * run before extraction, because picture and blip-fill lookups resolve their r:embed ids through
 * drawingRelationships and the XmlsEntry attached to each relationship. CopyRelationFile builds a
 * new relationships entry from another drawing's relationships and copies each resolvable target
 * under a new serial; for charts it also copies the chart's user-shape drawings. SetElementData
 * writes the tree and the relationships back, and the image helpers find pictures by name in the
 * same tree.
 */
using System;
using System.Collections.Generic;

namespace JalvoRia.Xlsx
{
    /// <summary>
    ///	Excelのワークシート分の描画クラス
    /// </summary>
    internal class XlsxDrawing : XlsxDisposable
    {
        /// <summary>
        /// Parsed drawing tree. It stays null until GetElementData runs, either directly or through
        /// the reader constructor, and most readers below return false or null while it is null.
        /// </summary>
        internal CT_wsDr wsDr;
        /// <summary>
        /// Book that owns every entry. LoadRelationships, CreateRelationFile and CopyRelationFile
        /// dereference it without a check, so the caller must assign it before calling any of them.
        /// </summary>
        internal XlsxBookData xlsxBookData;
        /// <summary>
        /// Relationships of this drawing, filled by LoadRelationships or CopyRelationFile. Picture
        /// and blip-fill extraction look up r:embed ids here, so it must be loaded before
        /// LoadDrawTableAll whenever pictures are present.
        /// </summary>
        internal CT_Relationships drawingRelationships;
        /// <summary>
        /// Entry of the drawing part itself. Its fullName is the path from which the relationships
        /// file name is derived.
        /// </summary>
        internal XmlsEntry xmlsEntry;
        /// <summary>
        /// Entry that holds the relationships XML. SetElementData writes the relationships only
        /// when this field and drawingRelationships are both set.
        /// </summary>
        internal XmlsEntry relsXmlsEntry;
        internal int maxId;

        /// <summary>
        /// XlsxDrawのデフォルトコンストラクタ
        /// </summary>
        public XlsxDrawing()
        {
            // Leaves wsDr null, so the load and image methods return false or null until
            // GetElementData supplies a tree.
            return;
        }

        /// <summary>
        ///	XlsxDrawのコンストラクタ
        /// </summary>
        /// <param name='reader'>指定したデータのSTREAM</param>
        /// <remarks>
        ///	<para>XlsxDrawクラスの描画オブジェクトを構築する。</para>
        ///	<para>引数なしはデフォルトコンストラクタを参照してください。</para>
        /// </remarks>
        /// <attention>なし</attention>
        public XlsxDrawing(System.Xml.XmlReader reader)
        {
            // Parses the drawing as soon as the object is built. The relationships are not loaded
            // here and have to be loaded with LoadRelationships afterwards.
            this.GetElementData(reader);
            return;
        }

        /// <summary>
        /// Flat output of LoadDrawTableAll in document order. A group's record comes before the
        /// records of its members, and TableDispose empties the list at the start of every load, so
        /// repeated loads do not pile up.
        /// </summary>
        internal List<XlsxDrawValue> drawValueList = new List<XlsxDrawValue>();

        /// <summary>
        /// Drawの削除
        /// </summary>
        /// <param name="disposing"></param>
        /// <remarks>
        ///	<para>Drawの削除を行います</para>
        /// </remarks>
        /// <attention>Drawの削除を行います</attention>
        protected override void Dispose(bool disposing)
        {
            //ここにインスタンスやパスオブジェクトのDispose処理を記述。
            if (!this.disposed)
            {
                ///パスオブジェクトの終了
                if (disposing)
                {
                    // Only the managed references are dropped, and only when disposing is true. A
                    // finalizer pass (disposing false) just sets the flag.
                    this.wsDr = null;
                    this.drawingRelationships = null;
                    // Empties the drawing records so their data can be collected along with the
                    // tree.
                    this.TableDispose();
                }
                // もう解放ずみであることを示すフラグをセットする。
                this.disposed = true;
            }
        }

        /// <summary>
        /// xlsxBookDataの削除
        /// </summary>
        /// <remarks>
        ///	<para>xlsxBookDataの削除を行います</para>
        /// </remarks>
        /// <attention>xlsxBookDataの削除を行います</attention>
        private void TableDispose()
        {
            // The count is read once into i. Each slot is nulled before Clear removes the slots
            // themselves.
            for (int i = this.drawValueList.Count, i2 = 0; i2 < i; i2++)
            {
                this.drawValueList[i2] = null;
            }
            this.drawValueList.Clear();
        }

        /// <summary>
        /// 要素データを取得する。
        /// </summary>
        /// <param name="reader">要素情報へのリファレンス</param>
        /// <returns>要素情報</returns>
        /// <remarks>
        ///	<para>指定した要素情報の要素情報を取得する。</para>
        /// </remarks>
        internal bool GetElementData(System.Xml.XmlReader reader)
    {
        // Replaces any tree parsed earlier. Always returns true, because a parse problem would
        // surface from the CT_wsDr constructor rather than through this return value.
        this.wsDr = new CT_wsDr(reader, null);
        return true;
    }

        /// <summary>
        /// wsDrイベント情報を設定する。
        /// </summary>
        /// <param name="entry">要素情報へのエントリー</param>
        /// <param name="xml">実際にSTREAMコピーを行うコンテンツへのリファレンス</param>
        /// <returns>false</returns>
        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            // The drawing tree is written first and its relationships second. Neither write
            // depends on the other's result.
            if (this.wsDr != null)
            {
                // 現在の書き込みデータをバッファに移す
                this.wsDr.SetElementData(entry, xml, namespaceURI);
            }
            // relリレーション ファイル
            if (this.relsXmlsEntry != null && this.drawingRelationships != null)
            {
                // A drawing that has no relationships entry, or whose relationships were never
                // parsed, writes only its tree. The method returns false in every case.
                this.drawingRelationships.SetElementData(this.relsXmlsEntry, this.relsXmlsEntry.xlsxXml, this.relsXmlsEntry.xlsxXml.namespaceURI);
            }
            return false;
        }

        #region wsDr関係

        internal bool LoadDrawTableAll()
        {
            // The list is cleared before the null check, so a call on an empty object leaves
            // drawValueList empty as well as returning false.
            this.TableDispose();
            if (this.wsDr == null) return false;
            // Only top-level children named xdr:twoCellAnchor or xdr:oneCellAnchor are turned into
            // records. Every other child name is skipped by the default branch.
            int count = this.wsDr.GetMainChildCount();
            int no;
            for (no = 0; no < count; no++)
            {
                CT_twoCellAnchor child = new CT_twoCellAnchor();
                switch (this.wsDr.mainNodeList[no].nodeName)
                {
                    case "xdr:twoCellAnchor":
                        child = (CT_twoCellAnchor)this.wsDr.mainNodeList[no];
                        LoadDrawTableSingle(child);
                        break;
                    case "xdr:oneCellAnchor":
                        // A one-cell anchor is handled through the same type. Its missing end
                        // marker leaves drawValue.to at its defaults inside LoadDrawTableSingle.
                        child = (CT_twoCellAnchor)this.wsDr.mainNodeList[no];
                        LoadDrawTableSingle(child);
                        break;
                    default:
                        continue;
                }
            }
            return true;
        }

        internal bool LoadRelationships()
        {
            // The entry is reset first, so a false return leaves relsXmlsEntry null.
            // drawingRelationships is not reset, so on failure it keeps whatever it held before.
            this.relsXmlsEntry = null;
            XlsxBookData book = this.xlsxBookData;
            // The relationships file name is derived from the drawing's own path, and the whole
            // book is then searched for it. A drawing without that entry returns false.
            InternalFileName ifn = new InternalFileName(this.xmlsEntry.fullName);
            string relationsipsfilename = ifn.GetRelationsipsFileName();
            XmlsEntry entry = book.SearchEntry(null, relationsipsfilename);
            if (entry == null) return false;
            this.relsXmlsEntry = entry;
            // Parses the relationships from the entry's reader. The reader has to be positioned so
            // that the XML can still be read.
            this.drawingRelationships = new CT_Relationships(this.relsXmlsEntry.xlsxXml.reader, null);
            int count = this.drawingRelationships.GetMainChildCount();
            int no;
            for (no = 0; no < count; no++)
            {
                CT_Relationship rel = (CT_Relationship)this.drawingRelationships.mainNodeList[no];
                // Each relationship gets the entry its Target points to. The relative Target is
                // first converted with RootPathConvert. When no entry is found, xmlsEntry stays
                // null, and GetDrawData_Picture then rejects any picture that uses that id.
                rel.xmlsEntry = book.SearchEntry(null, XlsxShared.RootPathConvert(rel.Target.value, false));
            }
            return true;
        }

        /// <summary>
        /// Appends a new relationships entry built from the XlsxInitial.Relationships template and
        /// sets relsXmlsEntry as a side effect. The parsed result is returned but not stored, so
        /// the caller decides where it goes.
        /// </summary>
        internal CT_Relationships CreateRelationFile()
        {
            InternalFileName ifn = new InternalFileName(this.xmlsEntry.fullName);
            string relationsipsfilename = ifn.GetRelationsipsFileName();
            XlsxBookData book = this.xlsxBookData;
            this.relsXmlsEntry = book.AppendEntry(relationsipsfilename, null, XlsxInitial.Relationships);
            CT_Relationships drawingRelationships = new CT_Relationships(this.relsXmlsEntry.xlsxXml.reader, null);
            // Marks the new relationships as modified so they are written out even if nothing is
            // imported.
            drawingRelationships.SetModify();
            return drawingRelationships;
        }

        /// <summary>
        /// sourceDrawing must already have its drawingRelationships loaded, because they are read
        /// without a check. The two sheet ids are only used to rewrite sheet references inside
        /// copied charts.
        /// </summary>
        internal bool CopyRelationFile(XlsxDrawing sourceDrawing, int sourceSheetId, int destinationSheetId)
        {
            this.drawingRelationships = this.CreateRelationFile();
            XlsxBookData book = this.xlsxBookData;
            CT_Relationships sourceRailationships = sourceDrawing.drawingRelationships;
            int count = sourceRailationships.GetMainChildCount();
            int no;
            for (no = 0; no < count; no++)
            {
                CT_Relationship sourceRelationship = (CT_Relationship)sourceRailationships.mainNodeList[no];
                // The source target is resolved inside this book, and its type is classified from
                // the relationship's Type string.
                XmlsEntry entry = book.SearchEntry(null, XlsxShared.RootPathConvert(sourceRelationship.Target.value, false));
                uint xlsxRelTypeParam = 0;
                XlsxRelationType relationType = book.GetRelationType(sourceRelationship.Type.value, ref xlsxRelTypeParam);
                // Relationships whose target entry is not found are not copied, so the new file
                // can hold fewer relationships than the source.
                if (entry != null)
                {
                    // ChangeTargetFileName with -1 gives the base name that GetNextSerial counts
                    // on. The same target is then renamed with the returned serial, so each copy
                    // gets its own file name.
                    int serial_new = book.baseXlsxZip.GetNextSerial(XlsxShared.RootPathConvert(XlsxShared.ChangeTargetFileName(sourceRelationship.Target.value, -1), false));
                    string targetFilename = XlsxShared.ChangeTargetFileName(sourceRelationship.Target.value, serial_new);
                    // Import adds a copy of the source relationship that points at the renamed
                    // target, and it returns that copy so its entry can be attached.
                    CT_Relationship saveRelationship = this.drawingRelationships.Import(sourceRelationship, targetFilename);
                    // 実ファイルの書き込みはSAVE時に実施
                    XmlsEntry saveEntry = book.CopyEntry(XlsxShared.RootPathConvert(targetFilename, false), entry);
                    // The new relationship points at the copied entry, which is the same link that
                    // LoadRelationships would set after a reload.
                    saveRelationship.xmlsEntry = saveEntry;
                    // Only chart targets need more work: a content-type override for the new part,
                    // rewritten sheet references, and copies of the chart's own user-shape
                    // drawings.
                    if (relationType == XlsxRelationType.Chart)
                    {
                        book.contentTypes.CreateOverrideOfficedocument(
                            XlsxShared.RootPathConvert(saveEntry.fullName, true),
                            ".drawingml.chart+xml");
                        DirectChangeChart changeChart = new DirectChangeChart();
                        // The copied chart still refers to the source sheet, so its references are
                        // changed from sourceSheetId to destinationSheetId.
                        changeChart.ChangeSheetName(saveEntry, book, sourceSheetId, destinationSheetId);
                        // The relationships of the original chart are looked up (entry, not
                        // saveEntry), because only the source chart has related parts yet.
                        InternalFileName ifn = new InternalFileName(entry.fullName);
                        string relationsipsfilename = ifn.GetRelationsipsFileName();
                        XmlsEntry relationsipsEntry = book.SearchEntry(null, relationsipsfilename);
                        if (relationsipsEntry != null)
                        {
                            // A reader that is already at an end element has been consumed by an
                            // earlier parse. A new reader over the stored bytes lets
                            // CT_Relationships read the file again from the start.
                            if (relationsipsEntry.xlsxXml.reader.NodeType == System.Xml.XmlNodeType.EndElement)
                            {
                                // ファイルが数10k以上のとき、新規で空にしないとreader.eofエラー
                                System.Xml.XmlReaderSettings rs = new System.Xml.XmlReaderSettings();
                                // Comments and processing instructions are skipped so that the
                                // parser meets only elements and text.
                                rs.IgnoreComments = true;
                                rs.IgnoreProcessingInstructions = true;
                                relationsipsEntry.xlsxXml.reader =
                                    System.Xml.XmlReader.Create(
                                        new System.IO.MemoryStream(relationsipsEntry.fileData),
                                        rs);
                                relationsipsEntry.xlsxXml.Attach();
                                relationsipsEntry.xlsxXml.namespaceURI = relationsipsEntry.xlsxXml.reader.NamespaceURI;
                            }
                            // The copy's relationships file is named after the copied chart, so it
                            // pairs with saveEntry and not with the source chart.
                            ifn= new InternalFileName(saveEntry.fullName);
                            relationsipsfilename = ifn.GetRelationsipsFileName();
                            // A new relationships entry for the copied chart is appended from the
                            // template. Its reader may already be exhausted, which is why the same
                            // reset follows.
                            XmlsEntry subjectRelationEntry = book.AppendEntry(relationsipsfilename, null, XlsxInitial.Relationships);
                            if (subjectRelationEntry.xlsxXml.reader.NodeType == System.Xml.XmlNodeType.EndElement)
                            {
                                // ファイルが数10k以上のとき、新規で空にしないとreader.eofエラー
                                System.Xml.XmlReaderSettings rs = new System.Xml.XmlReaderSettings();
                                rs.IgnoreComments = true;
                                rs.IgnoreProcessingInstructions = true;
                                subjectRelationEntry.xlsxXml.reader =
                                    System.Xml.XmlReader.Create(
                                        new System.IO.MemoryStream(subjectRelationEntry.fileData),
                                        rs);
                                subjectRelationEntry.xlsxXml.Attach();
                                subjectRelationEntry.xlsxXml.namespaceURI = subjectRelationEntry.xlsxXml.reader.NamespaceURI;
                            }
                            // Target relationships are parsed from the new entry and marked as
                            // modified so they are saved.
                            CT_Relationships subjectRelations = new CT_Relationships(subjectRelationEntry.xlsxXml.reader, null);
                            subjectRelations.SetModify();
                            CT_Relationships sourceRelations = new CT_Relationships(relationsipsEntry.xlsxXml.reader, null);
                            int count_1 = sourceRelations.GetMainChildCount();
                            int no_1;
                            // Of the chart's relationships, only those of the ChartUserShapes type
                            // are copied. Other types are only resolved, and targets that are not
                            // found are skipped.
                            for (no_1 = 0; no_1 < count_1; no_1++)
                            {
                                CT_Relationship relationship = (CT_Relationship)sourceRelations.mainNodeList[no_1];
                                relationship.xmlsEntry = book.SearchEntry(null, XlsxShared.RootPathConvert(relationship.Target.value, false));
                                if (relationship.xmlsEntry != null)
                                {
                                    uint xlsxRelTypeParam_1 = 0;
                                    XlsxRelationType relationType_1 = book.GetRelationType(relationship.Type.value, ref xlsxRelTypeParam_1);
                                    if (relationType_1 == XlsxRelationType.ChartUserShapes)
                                    {
                                        // The serial comes from the fixed base
                                        // "xl/drawings/drawing". For example, a serial of 3 gives
                                        // the content-type part name "/xl/drawings/drawing3.xml"
                                        // two lines below, which matches the renamed target.
                                        int serial_new_1 = book.baseXlsxZip.GetNextSerial("xl/drawings/drawing");
                                        string targetFilename_1 = XlsxShared.ChangeTargetFileName(relationship.Target.value, serial_new_1);
                                        CT_Relationship saveRelationship_1 = subjectRelations.Import(relationship, targetFilename_1);
                                        saveRelationship_1.SetModify();
                                        XmlsEntry saveEntry_1 = book.CopyEntry(XlsxShared.RootPathConvert(targetFilename_1, false), relationship.xmlsEntry);
                                        saveRelationship_1.xmlsEntry = saveEntry_1;
                                        // The copied entry gets the source entry's xlsxXml object,
                                        // so both entries refer to the same parsed XML object.
                                        saveRelationship_1.xmlsEntry.xlsxXml = relationship.xmlsEntry.xlsxXml;
                                        string contenttypefilename = string.Format(@"/xl/drawings/drawing{0}.xml", serial_new_1);
                                        book.contentTypes.CreateOverrideOfficedocument(contenttypefilename, ".drawingml.chartshapes+xml");
                                        // The updated relationships are written into the new
                                        // entry's in-memory data, so the copy exists before the
                                        // book is saved.
                                        subjectRelations.SetDefaultElementDataOnMemory(subjectRelationEntry, subjectRelationEntry.xlsxXml, subjectRelationEntry.xlsxXml.namespaceURI);
                                        subjectRelations = null;
                                        continue;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Returns true whatever was copied or skipped. Failures show up only as missing
            // relationships.
            return true;
        }

        /// <summary>
        /// The anchor's markers and print flag are collected into a template record that is never
        /// added itself. Each drawing object found below copies these into its own record, and an
        /// anchor with no start marker adds nothing.
        /// </summary>
        internal bool LoadDrawTableSingle(CT_twoCellAnchor child)
        {
            XlsxDrawValue drawValue = new XlsxDrawValue();
            if (child.from == null) return false;
            // TryParse writes 0 when the text is not an integer. For example, col "4" gives 4, and
            // an empty value gives 0, which is the first column.
            Int32.TryParse(child.from.col.nodeValue, out drawValue.from.col);
            Int32.TryParse(child.from.colOff.nodeValue, out drawValue.from.colOff);
            Int32.TryParse(child.from.row.nodeValue, out drawValue.from.row);
            Int32.TryParse(child.from.rowOff.nodeValue, out drawValue.from.rowOff);
            // A one-cell anchor has no end marker, so to keeps the defaults of XlsxDrawValue.
            if (child.to != null)
            {
                Int32.TryParse(child.to.col.nodeValue, out drawValue.to.col);
                Int32.TryParse(child.to.colOff.nodeValue, out drawValue.to.colOff);
                Int32.TryParse(child.to.row.nodeValue, out drawValue.to.row);
                Int32.TryParse(child.to.rowOff.nodeValue, out drawValue.to.rowOff);
            }
            // Only the xdr:clientData child is scanned. fPrintsWithSheet is cleared for "0" or
            // "false", and any other value, or no attribute, leaves the default from
            // XlsxDrawValue.
            foreach (XlsxBase baseDrw in child.mainNodeList)
            {
                if (baseDrw.nodeName.Equals("xdr:clientData") == true)
                {
                    foreach (XlsxBaseAttr xmlAttr in baseDrw.attributeList)
                    {
                        if (xmlAttr.name.Equals("fPrintsWithSheet") == true)
                        {
                            if (xmlAttr.value == "0" || xmlAttr.value == "false")
                            {
                                drawValue.fPrintsWithSheet = false;
                            }
                        }
                    }
                }
            }

            {
                // Every main child is wrapped and dispatched at group level 0. Children whose
                // optionParam names no draw type, such as the markers, are dropped by the default
                // branch there.
                int count = child.GetMainChildCount();
                int no;
                for (no = 0; no < count; no++)
                {
                    DrawParam drawParam = new DrawParam((XlsxBaseDrw)child.mainNodeList[no]);
                    LoadDrawTableSingleSub(drawParam, drawValue, 0);
                }
                // The anchor's sp member is dispatched as well, after the main children, again
                // with group level 0.
                if (child.sp != null)
                {
                    DrawParam drawParam = new DrawParam(child.sp);
                    LoadDrawTableSingleSub(drawParam, drawValue, 0);
                }
            }
            return true;
        }

        /// <summary>
        /// Builds one record for a drawing object and appends it. orgDrawValue supplies the anchor
        /// position and the print flag, groupLevel is the nesting depth, and the return value tells
        /// whether a record was added.
        /// </summary>
        internal bool LoadDrawTableSingleSub(DrawParam drawParam, XlsxDrawValue orgDrawValue, int groupLevel)
        {
            bool bRet = false;
            XlsxDrawValue drawValue = new XlsxDrawValue();
            // The optionParam of the wrapped element selects the extractor. An unknown type
            // returns false without adding anything.
            drawValue.DrawType = drawParam.baseDrw.optionParam;
            switch (drawValue.DrawType)
            {
                case XlsxDrawType.Picture:
                    bRet = this.GetDrawData_Picture(drawValue, drawParam);
                    break;
                case XlsxDrawType.Shape:
                    bRet = this.GetDrawData_Shape(drawValue, drawParam);
                    break;
                case XlsxDrawType.Connect:
                    bRet = this.GetDrawData_Connection(drawValue, drawParam);
                    break;
                case XlsxDrawType.GraphicFrame:
                    bRet = this.GetDrawData_GraphicFrame(drawValue, drawParam);
                    break;
                case XlsxDrawType.Group:
                    bRet = this.GetDrawData_Group(drawValue, drawParam);
                    break;
                default:
                    return false;
            }
            // When extraction fails, nothing is added and, for a group, its members are not
            // visited either.
            if (bRet == false) return false;
            XlsxDrawValue stackDrawValue = new XlsxDrawValue();
            stackDrawValue = drawValue;
            // Every record, group members included, carries the anchor's markers and print flag.
            // Its own offset and size come only from xfrm.
            stackDrawValue.to = orgDrawValue.to;
            stackDrawValue.from = orgDrawValue.from;
            stackDrawValue.GroupLevelNo = groupLevel;
            stackDrawValue.fPrintsWithSheet = orgDrawValue.fPrintsWithSheet;
            this.drawValueList.Add(stackDrawValue);
            // Group members come from grpSp's main children and get depth + 1 but keep the
            // anchor's markers. For example, an anchor holding a group of two shapes gives the
            // group at level 0 and then both shapes at level 1, and a nested group moves its
            // members to level 2.
            if (drawValue.DrawType == XlsxDrawType.Group)
            {
                int count;
                int no;
                count = drawParam.grpSp.GetMainChildCount();
                for (no = 0; no < count; no++)
                {
                    DrawParam subParam = new DrawParam((XlsxBaseDrw)drawParam.grpSp.mainNodeList[no]);
                    LoadDrawTableSingleSub(subParam, orgDrawValue, groupLevel + 1);
                }
            }
            return true;
        }

        #endregion

        /// <summary>
        /// A picture needs a positive id, a blip r:embed and spPr, and each missing piece returns
        /// false before a record exists.
        /// </summary>
        private bool GetDrawData_Picture(XlsxDrawValue drawValue, DrawParam drawParam)
        {
            if (drawParam.pic == null) return false;
            if (drawParam.pic.nvPicPr == null) return false;
            if (drawParam.pic.nvPicPr.cNvPr == null) return false;
            if (XlsxBaseAttr.IsValid(drawParam.pic.nvPicPr.cNvPr.id) == true)
            {
                Int32.TryParse(drawParam.pic.nvPicPr.cNvPr.id.value, out drawValue.id);
            }
            // A failed parse gives 0, so a missing or non-numeric id rejects the picture here.
            if (drawValue.id <= 0) return false;
            if (XlsxBaseAttr.IsValid(drawParam.pic.nvPicPr.cNvPr.name) == true)
            {
                drawValue.name = drawParam.pic.nvPicPr.cNvPr.name.value;
            }
            if (XlsxBaseAttr.IsValid(drawParam.pic.nvPicPr.cNvPr.descr) == true)
            {
                drawValue.descr = drawParam.pic.nvPicPr.cNvPr.descr.value;
            }
            if (drawParam.pic.blipFill == null) return false;
            if (drawParam.pic.blipFill.blip == null) return false;
            if (XlsxBaseAttr.IsValid(drawParam.pic.blipFill.blip.r_embed) == false) return false;
            string id = drawParam.pic.blipFill.blip.r_embed.value;
            int count = 0;
            // drawingRelationships must be loaded, because it is used without a check. When no
            // relationship has this id, the picture is still accepted, but without a file name or
            // data.
            CT_Relationship cT_Relationship = this.drawingRelationships.SelectId(id, ref count);
            if (cT_Relationship != null)
            {
                // A relationship whose target was not resolved in LoadRelationships rejects the
                // picture, as does an entry without data.
                if (cT_Relationship.xmlsEntry == null) return false;
                drawValue.fileName = cT_Relationship.xmlsEntry.fullName;
                drawValue.pEntry = cT_Relationship.xmlsEntry.fileData;
                drawValue.dwSize = cT_Relationship.xmlsEntry.fileDataSize;
                if (drawValue.pEntry == null) return false;
            }

            if (drawParam.pic.spPr == null) return false;
            // spPr.xfrm supplies rotation, flips, offset and extent. An absent xfrm leaves them at
            // their defaults but still accepts the picture.
            this.GetDrawData_xfrm(drawParam.pic.spPr.xfrm, drawValue);
            return true;
        }
        private bool GetDrawData_Shape(XlsxDrawValue drawValue, DrawParam drawParam)
        {
            if (drawParam.sp == null) return false;
            if (drawParam.sp.nvSpPr == null) return false;
            if (drawParam.sp.nvSpPr.cNvPr == null) return false;
            if (XlsxBaseAttr.IsValid(drawParam.sp.nvSpPr.cNvPr.id) == true)
            {
                Int32.TryParse(drawParam.sp.nvSpPr.cNvPr.id.value, out drawValue.id);
            }
            if (drawValue.id <= 0) return false;
            if (XlsxBaseAttr.IsValid(drawParam.sp.nvSpPr.cNvPr.name) == true)
            {
                drawValue.name = drawParam.sp.nvSpPr.cNvPr.name.value;
            }
            if (XlsxBaseAttr.IsValid(drawParam.sp.nvSpPr.cNvPr.descr) == true)
            {
                drawValue.descr = drawParam.sp.nvSpPr.cNvPr.descr.value;
            }
            // Fill flags are first derived from the style references, where idx 0 means no fill.
            // GetDrawData_spPr later overrides them when spPr states a fill explicitly. For
            // example, fillRef idx="0" together with an spPr solidFill ends with isNoFill false.
            this.GetDrawData_style(drawParam.sp.style, drawValue.style);
            drawValue.isNoFill = (drawValue.style.fillRef.idx == 0);
            drawValue.ln.isNoFill = (drawValue.style.lnRef.idx == 0);
            this.GetDrawData_txBody(drawParam.sp.txBody, drawValue.txBody);
            if (drawParam.sp.nvSpPr.cNvSpPr != null)
            {
                // txBox must be numeric: "1" makes a text box, while "true" fails TryParse,
                // becomes 0 and gives false here.
                Int32 txBox = 0;
                if (XlsxBaseAttr.IsValid(drawParam.sp.nvSpPr.cNvSpPr.txBox) == true)
                {
                    Int32.TryParse(drawParam.sp.nvSpPr.cNvSpPr.txBox.value, out txBox);
                }
                drawValue.isTextBox = (txBox == 0 ? false : true);
            }
            // Any text body makes the shape a text box, whatever cNvSpPr said.
            if(drawParam.sp.txBody != null)
            {
                drawValue.isTextBox = true;
            }
            // This runs after the style step, so explicit spPr fills and lines take precedence
            // over the style references.
            this.GetDrawData_spPr(drawParam.sp.spPr, drawValue);

            if (drawParam.sp.txBody != null && drawValue.isTextBox)
            {
                // The original text element is kept as it is, next to the extracted copy in
                // drawValue.txBody.
                drawValue.txBody_DontTouch = drawParam.sp.txBody;
            }

            return true;
        }
        /// <summary>
        /// A connector is extracted like a shape but has no text body. Its fill flags likewise
        /// start from the style and are then overridden by spPr.
        /// </summary>
        private bool GetDrawData_Connection(XlsxDrawValue drawValue, DrawParam drawParam)
        {
            if (drawParam.cxnSp == null) return false;
            if (drawParam.cxnSp.nvCxnSpPr == null) return false;
            if (drawParam.cxnSp.nvCxnSpPr.cNvPr == null) return false;
            if (XlsxBaseAttr.IsValid(drawParam.cxnSp.nvCxnSpPr.cNvPr.id) == true)
            {
                Int32.TryParse(drawParam.cxnSp.nvCxnSpPr.cNvPr.id.value, out drawValue.id);
            }
            if (drawValue.id <= 0) return false;
            if (XlsxBaseAttr.IsValid(drawParam.cxnSp.nvCxnSpPr.cNvPr.name) == true)
            {
                drawValue.name = drawParam.cxnSp.nvCxnSpPr.cNvPr.name.value;
            }
            if (XlsxBaseAttr.IsValid(drawParam.cxnSp.nvCxnSpPr.cNvPr.descr) == true)
            {
                drawValue.descr = drawParam.cxnSp.nvCxnSpPr.cNvPr.descr.value;
            }
            this.GetDrawData_style(drawParam.cxnSp.style, drawValue.style);
            drawValue.isNoFill = (drawValue.style.fillRef.idx == 0);
            drawValue.ln.isNoFill = (drawValue.style.lnRef.idx == 0);
            this.GetDrawData_spPr(drawParam.cxnSp.spPr, drawValue);
            return true;
        }
        /// <summary>
        /// Graphic frames get only an id, a name and a description. Their position comes solely
        /// from the anchor markers applied later.
        /// </summary>
        private bool GetDrawData_GraphicFrame(XlsxDrawValue drawValue, DrawParam drawParam)
        {
            if (drawParam.graphicFrame == null) return false;
            if (drawParam.graphicFrame.nvGraphicFramePr == null) return false;
            if (drawParam.graphicFrame.nvGraphicFramePr.cNvPr == null) return false;
            if (XlsxBaseAttr.IsValid(drawParam.graphicFrame.nvGraphicFramePr.cNvPr.id) == true)
            {
                Int32.TryParse(drawParam.graphicFrame.nvGraphicFramePr.cNvPr.id.value, out drawValue.id);
            }
            if (drawValue.id <= 0) return false;
            if (XlsxBaseAttr.IsValid(drawParam.graphicFrame.nvGraphicFramePr.cNvPr.name) == true)
            {
                drawValue.name = drawParam.graphicFrame.nvGraphicFramePr.cNvPr.name.value;
            }
            if (XlsxBaseAttr.IsValid(drawParam.graphicFrame.nvGraphicFramePr.cNvPr.descr) == true)
            {
                drawValue.descr = drawParam.graphicFrame.nvGraphicFramePr.cNvPr.descr.value;
            }
            return true;
        }
        /// <summary>
        /// Groups take their offset and size from grpSpPr.xfrm when it is present. The members are
        /// visited afterwards in LoadDrawTableSingleSub.
        /// </summary>
        private bool GetDrawData_Group(XlsxDrawValue drawValue, DrawParam drawParam)
        {
            if (drawParam.grpSp == null) return false;
            if (drawParam.grpSp.nvGrpSpPr == null) return false;
            if (drawParam.grpSp.nvGrpSpPr.cNvPr == null) return false;
            if (XlsxBaseAttr.IsValid(drawParam.grpSp.nvGrpSpPr.cNvPr.id) == true)
            {
                Int32.TryParse(drawParam.grpSp.nvGrpSpPr.cNvPr.id.value, out drawValue.id);
            }
            if (drawValue.id <= 0) return false;
            if (XlsxBaseAttr.IsValid(drawParam.grpSp.nvGrpSpPr.cNvPr.name) == true)
            {
                drawValue.name = drawParam.grpSp.nvGrpSpPr.cNvPr.name.value;
            }
            if (XlsxBaseAttr.IsValid(drawParam.grpSp.nvGrpSpPr.cNvPr.descr) == true)
            {
                drawValue.descr = drawParam.grpSp.nvGrpSpPr.cNvPr.descr.value;
            }
            if (drawParam.grpSp.grpSpPr != null)
            {
                this.GetDrawData_xfrm(drawParam.grpSp.grpSpPr.xfrm, drawValue);
            }
            return true;
        }
        /// <summary>
        /// Copies geometry, fills, line and 3-D settings. Each helper ignores a null element and
        /// leaves its target at the defaults.
        /// </summary>
        private bool GetDrawData_spPr(CT_spPr spPr, XlsxDrawValue drawValue)
        {
            if (spPr == null) return false;
            this.GetDrawData_xfrm(spPr.xfrm, drawValue);
            this.GetDrawData_prstGeom(spPr.prstGeom, drawValue);
            this.GetDrawData_solidFill(spPr.solidFill, drawValue.solidFill);
            this.GetDrawData_gradFill(spPr.gradFill, drawValue.gradFill);
            this.GetDrawData_blipFill(spPr.blipFill, drawValue.blipFill);
            this.GetDrawData_ln(spPr.ln, drawValue.ln);
            this.GetDrawData_scene3d(spPr.scene3d, drawValue.scene3d);
            this.GetDrawData_sp3d(spPr.sp3d, drawValue.sp3d);
            if (spPr != null)
            {
                // An explicit noFill wins over any fill. With neither noFill nor a fill present,
                // the flag derived from the style stays.
                if (spPr.noFill != null)
                {
                    drawValue.isNoFill = true;
                }
                else if (spPr.solidFill != null || spPr.gradFill != null || spPr.blipFill != null)
                {
                    drawValue.isNoFill = false;
                }
            }
            return true;
        }
        /// <summary>
        /// Every attribute is optional. Flips count only "1" or "true", and numeric text that fails
        /// to parse writes 0 into its field.
        /// </summary>
        private bool GetDrawData_xfrm(CT_xfrm xfrm, XlsxDrawValue drawValue)
        {
            if (xfrm == null) return false;
            if (XlsxBaseAttr.IsValid(xfrm.rot) == true)
            {
                Int32.TryParse(xfrm.rot.value, out drawValue.xfrm_rot);
            }
            if (XlsxBaseAttr.IsValid(xfrm.flipH) == true)
            {
                drawValue.isFlipH = (xfrm.flipH.value == "1" || xfrm.flipH.value == "true");
            }
            if (XlsxBaseAttr.IsValid(xfrm.flipV) == true)
            {
                drawValue.isFlipV = (xfrm.flipV.value == "1" || xfrm.flipV.value == "true");
            }
            if (xfrm.off != null)
            {
                if (XlsxBaseAttr.IsValid(xfrm.off.x) == true)
                {
                    Int32.TryParse(xfrm.off.x.value, out drawValue.off_x);
                }
                if (XlsxBaseAttr.IsValid(xfrm.off.y) == true)
                {
                    Int32.TryParse(xfrm.off.y.value, out drawValue.off_y);
                }
            }
            if (xfrm.ext != null)
            {
                if (XlsxBaseAttr.IsValid(xfrm.ext.cx) == true)
                {
                    Int32.TryParse(xfrm.ext.cx.value, out drawValue.ext_cx);
                }
                if (XlsxBaseAttr.IsValid(xfrm.ext.cy) == true)
                {
                    Int32.TryParse(xfrm.ext.cy.value, out drawValue.ext_cy);
                }
            }
            return true;
        }
        private bool GetDrawData_prstGeom(CT_prstGeom prstGeom, XlsxDrawValue drawValue)
        {
            if (prstGeom == null) return false;
            if (XlsxBaseAttr.IsValid(prstGeom.prst) == true)
            {
                // The preset name is stored in fileName and then mapped to ShapeType. When prst is
                // absent, GetIndex receives whatever fileName already held.
                drawValue.fileName = prstGeom.prst.value;
            }
            drawValue.ShapeType = ST_ShapeType.GetIndex(drawValue.fileName);
            if (prstGeom.avLst != null)
            {
                int count;
                int no;
                count = prstGeom.avLst.GetMainChildCount();
                for (no = 0; no < count; no++)
                {
                    // Adjust guides are appended to avLst in document order, one entry for each
                    // gd.
                    CT_gd gd = (CT_gd)prstGeom.avLst.mainNodeList[no];
                    GetDrawData_prstGeom_gd(gd, drawValue.avLst);
                }
            }
            return true;
        }
        /// <summary>
        /// Tile settings are copied first. The image is then found by a case-insensitive r:embed
        /// match over drawingRelationships, and the first match wins.
        /// </summary>
        private bool GetDrawData_blipFill(CT_blipFill blipFill, XlsxDrawBlipFill drawBlipFill)
        {
            if (blipFill == null) return false;
            if (blipFill.tile != null)
            {
                if (XlsxBaseAttr.IsValid(blipFill.tile.tx) == true)
                {
                    Int32.TryParse(blipFill.tile.tx.value, out drawBlipFill.tx);
                }
                if (XlsxBaseAttr.IsValid(blipFill.tile.ty) == true)
                {
                    Int32.TryParse(blipFill.tile.ty.value, out drawBlipFill.ty);
                }
                if (XlsxBaseAttr.IsValid(blipFill.tile.sx) == true)
                {
                    Int32.TryParse(blipFill.tile.sx.value, out drawBlipFill.sx);
                }
                if (XlsxBaseAttr.IsValid(blipFill.tile.sy) == true)
                {
                    Int32.TryParse(blipFill.tile.sy.value, out drawBlipFill.sy);
                }
                if (XlsxBaseAttr.IsValid(blipFill.tile.flip) == true)
                {
                    drawBlipFill.flip = blipFill.tile.flip.value;
                }
                if (XlsxBaseAttr.IsValid(blipFill.tile.algn) == true)
                {
                    drawBlipFill.algn = blipFill.tile.algn.value;
                }
            }
            if (blipFill.blip == null) return false;
            if (XlsxBaseAttr.IsValid(blipFill.blip.r_embed) == true)
            {
                drawBlipFill.r_embed = blipFill.blip.r_embed.value;
            }
            // An empty embed id returns false even though the tile values were already stored.
            if (String.IsNullOrEmpty(drawBlipFill.r_embed)) return false;
            int count;
            int no;
            CT_Relationship rel;
            count = this.drawingRelationships.GetMainChildCount();
            for (no = 0; no < count; no++)
            {
                rel = (CT_Relationship)this.drawingRelationships.mainNodeList[no];
                if (rel != null && XlsxBaseAttr.IsValid(rel.Id) == true && String.Compare(rel.Id.value, drawBlipFill.r_embed, true) == 0)
                {
                    if (XlsxBaseAttr.IsValid(rel.Target) == true)
                    {
                        // The relationship's relative Target is stored here, whereas pictures
                        // store the resolved entry's fullName.
                        drawBlipFill.fileName = rel.Target.value;
                    }
                    drawBlipFill.entry = rel.xmlsEntry.fileData;
                    drawBlipFill.size = rel.xmlsEntry.fileDataSize;
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Copies gradient attributes, path rectangle, stops, tile rectangle and linear angle. Each
        /// part is optional.
        /// </summary>
        private bool GetDrawData_gradFill(CT_gradFill gradFill, XlsxDrawGradFill drawGradFill)
        {
            if (gradFill == null) return false;
            if (XlsxBaseAttr.IsValid(gradFill.rotWithShape) == true)
            {
                Int32.TryParse(gradFill.rotWithShape.value, out drawGradFill.rotWithShape);
            }
            if (XlsxBaseAttr.IsValid(gradFill.flip) == true)
            {
                drawGradFill.flip = gradFill.flip.value;
            }

            if (gradFill.path != null)
            {
                if (XlsxBaseAttr.IsValid(gradFill.path.path) == true)
                {
                    drawGradFill.path = gradFill.path.path.value;
                }
                // The path's fillToRect is read through the rectangle overload, which writes the
                // edges into path_fillToRect.
                this.GetDrawData_gradFill_gs(gradFill.path.fillToRect, ref drawGradFill.path_fillToRect);
            }
            if (gradFill.gsLst != null)
            {
                int count;
                int no;
                count = gradFill.gsLst.GetMainChildCount();
                for (no = 0; no < count; no++)
                {
                    CT_gs gs = (CT_gs)gradFill.gsLst.mainNodeList[no];
                    // Each stop is appended to gsLst in document order.
                    this.GetDrawData_gradFill_gs(gs, drawGradFill);
                }
            }
            this.GetDrawData_gradFill_gs(gradFill.tileRect, ref drawGradFill.tileRect);
            if (gradFill.lin != null)
            {
                // lin_Valid records that a linear element exists even when it has no attributes.
                drawGradFill.lin_Valid = true;
                if (XlsxBaseAttr.IsValid(gradFill.lin.ang) == true)
                {
                    Int32.TryParse(gradFill.lin.ang.value, out drawGradFill.lin_ang);
                }
                if (XlsxBaseAttr.IsValid(gradFill.lin.scaled) == true)
                {
                    Int32.TryParse(gradFill.lin.scaled.value, out drawGradFill.lin_scaled);
                }
            }

            return true;
        }
        /// <summary>
        /// The scheme colour is stored as an index together with its modifiers, and the RGB value
        /// is kept as text. Both can be set from one element.
        /// </summary>
        private bool GetDrawData_solidFill(CT_solidFill solidFill, XlsxDrawSolidFill drawSolidFill)
        {
            if (solidFill == null) return false;
            if (solidFill.schemeClr != null)
            {
                drawSolidFill.schemeClr_val = ST_SchemeColorVal.GetIndex(solidFill.schemeClr.val.value);
                if (solidFill.schemeClr.alpha != null && XlsxBaseAttr.IsValid(solidFill.schemeClr.alpha.val) == true)
                {
                    Int32.TryParse(solidFill.schemeClr.alpha.val.value, out drawSolidFill.schemeClr_alpha_val);
                }
                if (solidFill.schemeClr.lumMod != null && XlsxBaseAttr.IsValid(solidFill.schemeClr.lumMod.val) == true)
                {
                    Int32.TryParse(solidFill.schemeClr.lumMod.val.value, out drawSolidFill.schemeClr_lumMod_val);
                }
                if (solidFill.schemeClr.lumOff != null && XlsxBaseAttr.IsValid(solidFill.schemeClr.lumOff.val) == true)
                {
                    Int32.TryParse(solidFill.schemeClr.lumOff.val.value, out drawSolidFill.schemeClr_lumOff_val);
                }
                if (solidFill.schemeClr.shade != null && XlsxBaseAttr.IsValid(solidFill.schemeClr.shade.val) == true)
                {
                    Int32.TryParse(solidFill.schemeClr.shade.val.value, out drawSolidFill.schemeClr_shade_val);
                }
            }
            if (solidFill.srgbClr != null && XlsxBaseAttr.IsValid(solidFill.srgbClr.val) == true)
            {
                drawSolidFill.srgbClr_val = solidFill.srgbClr.val.value;
            }
            if (solidFill.srgbClr != null && solidFill.srgbClr.alpha != null && XlsxBaseAttr.IsValid(solidFill.srgbClr.alpha.val) == true)
            {
                Int32.TryParse(solidFill.srgbClr.alpha.val.value, out drawSolidFill.srgbClr_alpha_val);
            }
            return true;
        }
        /// <summary>
        /// Edges map as t to Y, r to Width, b to Height and l to X, so Width and Height hold
        /// insets, not sizes. For example, l=50000 r=50000 gives X=50000 and Width=50000.
        /// Int32.Parse throws on non-integer text here.
        /// </summary>
        private bool GetDrawData_gradFill_gs(CT_tileRect fillToRect, ref System.Drawing.Rectangle rect)
        {
            if (fillToRect == null) return false;
            if (XlsxBaseAttr.IsValid(fillToRect.t) == true)
            {
                rect.Y = Int32.Parse(fillToRect.t.value);
            }
            if (XlsxBaseAttr.IsValid(fillToRect.r) == true)
            {
                rect.Width = Int32.Parse(fillToRect.r.value);
            }
            if (XlsxBaseAttr.IsValid(fillToRect.b) == true)
            {
                rect.Height = Int32.Parse(fillToRect.b.value);
            }
            if (XlsxBaseAttr.IsValid(fillToRect.l) == true)
            {
                rect.X = Int32.Parse(fillToRect.l.value);
            }
            return true;
        }
        /// <summary>
        /// Each stop becomes a record with its position. Only an srgbClr colour is captured, so
        /// stops with other colour kinds keep the default colour.
        /// </summary>
        private bool GetDrawData_gradFill_gs(CT_gs gs, XlsxDrawGradFill drawGradFill)
        {
            if (gs == null) return false;

            XlsxDrawGradFillGs drawGradFillGs = new XlsxDrawGradFillGs();
            if (XlsxBaseAttr.IsValid(gs.pos) == true)
            {
                Int32.TryParse(gs.pos.value, out drawGradFillGs.pos);
            }
            if (gs.srgbClr != null && XlsxBaseAttr.IsValid(gs.srgbClr.val) == true)
            {
                drawGradFillGs.srgbClr_val = gs.srgbClr.val.value;
            }
            drawGradFill.gsLst.Add(drawGradFillGs);
            return true;
        }
        /// <summary>
        /// Name and formula are kept as raw text and appended in order.
        /// </summary>
        private bool GetDrawData_prstGeom_gd(CT_gd gd, XlsxDrawAvLst avLst)
        {
            if (gd == null) return false;

            XlsxDrawAvLst_gd drawAvLst_gd = new XlsxDrawAvLst_gd();
            if (XlsxBaseAttr.IsValid(gd.name) == true)
            {
                drawAvLst_gd.name = gd.name.value;
            }
            if (XlsxBaseAttr.IsValid(gd.fmla) == true)
            {
                drawAvLst_gd.fmla = gd.fmla.value;
            }

            avLst.gd.Add(drawAvLst_gd);
            return true;
        }
        /// <summary>
        /// Camera preset and light rig settings are copied, and each rotation is read through
        /// GetDrawData_scene3d_rot.
        /// </summary>
        private bool GetDrawData_scene3d(CT_scene3d scene3d, XlsxDrawScene3d drawScene3d)
        {
            if (scene3d == null) return false;
            if (scene3d.camera != null)
            {
                if (XlsxBaseAttr.IsValid(scene3d.camera.prst) == true)
                {
                    drawScene3d.camera_prst = scene3d.camera.prst.value;
                }
                this.GetDrawData_scene3d_rot(scene3d.camera.rot, drawScene3d.camera_rot);
            }
            if (scene3d.lightRig != null)
            {
                if (XlsxBaseAttr.IsValid(scene3d.lightRig.rig) == true)
                {
                    drawScene3d.lightRig_rig = scene3d.lightRig.rig.value;
                }
                if (XlsxBaseAttr.IsValid(scene3d.lightRig.dir) == true)
                {
                    drawScene3d.lightRig_dir = scene3d.lightRig.dir.value;
                }
                this.GetDrawData_scene3d_rot(scene3d.lightRig.rot, drawScene3d.lightRig_rot);
            }
            return true;
        }
        private bool GetDrawData_scene3d_rot(CT_rot rot, XlsxDrawScene3d_rot drawScene3d_rot)
        {
            // lat, lon and rev are parsed separately. A value that fails to parse becomes 0, and
            // an absent one leaves its field unchanged.
            if (rot == null) return false;
            if (XlsxBaseAttr.IsValid(rot.lat) == true)
            {
                Int32.TryParse(rot.lat.value, out drawScene3d_rot.lat);
            }
            if (XlsxBaseAttr.IsValid(rot.lon) == true)
            {
                Int32.TryParse(rot.lon.value, out drawScene3d_rot.lon);
            }
            if (XlsxBaseAttr.IsValid(rot.rev) == true)
            {
                Int32.TryParse(rot.rev.value, out drawScene3d_rot.rev);
            }
            return true;
        }
        private bool GetDrawData_sp3d(CT_sp3d sp3d, XlsxDrawSp3d drawSp3d)
        {
            if (sp3d == null) return false;
            if (XlsxBaseAttr.IsValid(sp3d.extrusionH) == true)
            {
                Int32.TryParse(sp3d.extrusionH.value, out drawSp3d.extrusionH);
            }
            if (XlsxBaseAttr.IsValid(sp3d.contourW) == true)
            {
                // contourW uses Int32.Parse, so non-numeric text throws here instead of becoming
                // 0.
                drawSp3d.contourW = Int32.Parse(sp3d.contourW.value);
            }
            if (sp3d.bevelB != null)
            {
                if (XlsxBaseAttr.IsValid(sp3d.bevelB.w) == true)
                {
                    Int32.TryParse(sp3d.bevelB.w.value, out drawSp3d.bevelB_w);
                }
                if (XlsxBaseAttr.IsValid(sp3d.bevelB.h) == true)
                {
                    Int32.TryParse(sp3d.bevelB.h.value, out drawSp3d.bevelB_h);
                }
            }
            if (sp3d.bevelT != null)
            {
                if (XlsxBaseAttr.IsValid(sp3d.bevelT.w) == true)
                {
                    Int32.TryParse(sp3d.bevelT.w.value, out drawSp3d.bevelT_w);
                }
                if (XlsxBaseAttr.IsValid(sp3d.bevelT.h) == true)
                {
                    Int32.TryParse(sp3d.bevelT.h.value, out drawSp3d.bevelT_h);
                }
            }
            return true;
        }
        /// <summary>
        /// One reader serves all four style references. idx and the scRGB channels are numbers, and
        /// a scheme colour becomes an index.
        /// </summary>
        private bool GetDrawData_style_ref(CT_lnRef inRef, XlsxDrawStyle_Ref style_Ref)
        {
            if (inRef == null) return false;
            if (XlsxBaseAttr.IsValid(inRef.idx) == true)
            {
                Int32.TryParse(inRef.idx.value, out style_Ref.idx);
            }
            if (inRef.scrgbClr != null)
            {
                if (XlsxBaseAttr.IsValid(inRef.scrgbClr.r) == true)
                {
                    Int32.TryParse(inRef.scrgbClr.r.value, out style_Ref.r);
                }
                if (XlsxBaseAttr.IsValid(inRef.scrgbClr.g) == true)
                {
                    Int32.TryParse(inRef.scrgbClr.g.value, out style_Ref.g);
                }
                if (XlsxBaseAttr.IsValid(inRef.scrgbClr.b) == true)
                {
                    Int32.TryParse(inRef.scrgbClr.b.value, out style_Ref.b);
                }
            }
            if (inRef.schemeClr != null && XlsxBaseAttr.IsValid(inRef.schemeClr.val) == true)
            {
                style_Ref.schemeClr_val = ST_SchemeColorVal.GetIndex(inRef.schemeClr.val.value);
            }
            return true;
        }
        /// <summary>
        /// A missing style leaves all four references at their defaults, so the derived fill flags
        /// then rest on those defaults.
        /// </summary>
        private bool GetDrawData_style(CT_style style, XlsxDrawStyle drawStyle)
        {
            if (style == null) return false;
            this.GetDrawData_style_ref(style.lnRef, drawStyle.lnRef);
            this.GetDrawData_style_ref(style.fillRef, drawStyle.fillRef);
            this.GetDrawData_style_ref(style.effectRef, drawStyle.effectRef);
            this.GetDrawData_style_ref(style.fontRef, drawStyle.fontRef);
            return true;
        }
        /// <summary>
        /// The run record is added before its fields are filled, so a run without properties or
        /// text still appears. A missing pitchFamily or charset becomes -1.
        /// </summary>
        private bool GetDrawData_txBody_r(CT_r r, XlsxDrawTxBody_p txBody_p)
        {
            if (r == null) return false;
            XlsxDrawTxBody_r drawTxBody_r = new XlsxDrawTxBody_r();
            txBody_p.rs.Add(drawTxBody_r);
            if (r.rPr != null)
            {
                if (XlsxBaseAttr.IsValid(r.rPr.sz) == true)
                {
                    Int32.TryParse(r.rPr.sz.value, out drawTxBody_r.sz);
                }
                if (XlsxBaseAttr.IsValid(r.rPr.u) == true)
                {
                    drawTxBody_r.u = r.rPr.u.value;
                }
                if (XlsxBaseAttr.IsValid(r.rPr.i) == true)
                {
                    Int32.TryParse(r.rPr.i.value, out drawTxBody_r.i);
                }
                if (XlsxBaseAttr.IsValid(r.rPr.b) == true)
                {
                    Int32.TryParse(r.rPr.b.value, out drawTxBody_r.b);
                }
                if (r.rPr.latin != null)
                {
                    if (XlsxBaseAttr.IsValid(r.rPr.latin.typeface) == true)
                    {
                        drawTxBody_r.latin.typeface = r.rPr.latin.typeface.value;
                    }
                    drawTxBody_r.latin.pitchFamily = XlsxBaseAttr.IsValid(r.rPr.latin.pitchFamily) == true ? Int32.Parse(r.rPr.latin.pitchFamily.value) : -1;
                    drawTxBody_r.latin.charset = XlsxBaseAttr.IsValid(r.rPr.latin.charset) == true ? Int32.Parse(r.rPr.latin.charset.value) : -1;
                }
                if (r.rPr.ea != null)
                {
                    if (XlsxBaseAttr.IsValid(r.rPr.ea.typeface) == true)
                    {
                        drawTxBody_r.ea.typeface = r.rPr.ea.typeface.value;
                    }
                    drawTxBody_r.ea.pitchFamily = XlsxBaseAttr.IsValid(r.rPr.ea.pitchFamily) == true ? Int32.Parse(r.rPr.ea.pitchFamily.value) : -1;
                    drawTxBody_r.ea.charset = XlsxBaseAttr.IsValid(r.rPr.ea.charset) == true ? Int32.Parse(r.rPr.ea.charset.value) : -1;
                }
                this.GetDrawData_solidFill(r.rPr.solidFill, drawTxBody_r.rPr_solidFill);
            }
            if (r.t != null)
            {
                drawTxBody_r.t = r.t.nodeValue;
            }
            return true;
        }
        /// <summary>
        /// Runs, line breaks and unnamed nodes are read as runs, and other paragraph children are
        /// skipped. For example, "Ab", a break and "cd" give three runs: "Ab", "\n" and "cd".
        /// </summary>
        private bool GetDrawData_txBody_p(CT_p p, XlsxDrawTxBody txBody)
        {
            if (p == null) return false;
            XlsxDrawTxBody_p txBody_p = new XlsxDrawTxBody_p();
            if (p.pPr != null && XlsxBaseAttr.IsValid(p.pPr.algn) == true)
            {
                txBody_p.pPr_algn = p.pPr.algn.value;
            }
            txBody.ps.Add(txBody_p);
            int count;
            int no;
            count = p.mainNodeList.Count;
            for (no = 0; no < count; no++)
            {
                XlsxBase xlsxBase = p.mainNodeList[no];
                if (xlsxBase.nodeName == null || String.Compare(xlsxBase.nodeName, "a:r") == 0 || String.Compare(xlsxBase.nodeName, "a:br") == 0)
                {
                    this.GetDrawData_txBody_r((CT_r)xlsxBase, txBody_p);
                    if (xlsxBase.nodeName != null && String.Compare(xlsxBase.nodeName, "a:br") == 0)
                    {
                        // The break's record was just appended, so the last slot is that record,
                        // and its text is set to a newline.
                        txBody_p.rs[txBody_p.rs.Count - 1].t = "\n";
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Without bodyPr nothing is read, not even the paragraphs. wrap becomes 1 only for
        /// "square", and insets that fail to parse fall back to 90000 for left and right or 46800
        /// for top and bottom.
        /// </summary>
        private bool GetDrawData_txBody(CT_txBody txBody, XlsxDrawTxBody drawTxBody)
        {
            if (txBody == null) return false;
            if (txBody.bodyPr == null) return false;
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.anchor) == true)
            {
                drawTxBody.anchor = ST_TextAnchoringType.GetIndex(txBody.bodyPr.anchor.value);
            }
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.anchorCtr) == true)
            {
                Int32.TryParse(txBody.bodyPr.anchorCtr.value, out drawTxBody.anchorCtr);
            }
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.vert) == true)
            {
                drawTxBody.vert = ST_TextVerticalType.GetIndex(txBody.bodyPr.vert.value);
            }
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.wrap) == true && String.Compare(txBody.bodyPr.wrap.value, "square") == 0)
            {
                drawTxBody.wrap = 1;
            }
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.rtlCol) == true)
            {
                Int32.TryParse(txBody.bodyPr.rtlCol.value, out drawTxBody.rtlCol);
            }
            Int32 tempValue;
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.lIns) == true)
            {
                drawTxBody.lIns = Int32.TryParse(txBody.bodyPr.lIns.value, out tempValue) ? tempValue : 90000;
            }
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.rIns) == true)
            {
                drawTxBody.rIns = Int32.TryParse(txBody.bodyPr.rIns.value, out tempValue) ? tempValue : 90000;
            }
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.tIns) == true)
            {
                drawTxBody.tIns = Int32.TryParse(txBody.bodyPr.tIns.value, out tempValue) ? tempValue : 46800;
            }
            if (XlsxBaseAttr.IsValid(txBody.bodyPr.bIns) == true)
            {
                drawTxBody.bIns = Int32.TryParse(txBody.bodyPr.bIns.value, out tempValue) ? tempValue : 46800;
            }

            int count;
            int no;
            count = txBody.mainNodeList.Count;
            for (no = 0; no < count; no++)
            {
                // Each main child of the text body is read as a paragraph, in order.
                CT_p p = (CT_p)txBody.mainNodeList[no];
                this.GetDrawData_txBody_p(p, drawTxBody);
            }
            return true;
        }
        /// <summary>
        /// Width, compound type, colour, dash and line-end settings are copied. An explicit noFill
        /// wins, a solid or gradient fill clears the flag, and otherwise the style-derived flag
        /// stays.
        /// </summary>
        private bool GetDrawData_ln(CT_ln ln, XlsxDrawLn drawLn)
        {
            if (ln == null) return false;
            if (XlsxBaseAttr.IsValid(ln.w) == true)
            {
                Int32.TryParse(ln.w.value, out drawLn.w);
            }
            if (XlsxBaseAttr.IsValid(ln.cmpd) == true)
            {
                drawLn.cmpd = ST_CompoundLine.GetIndex(ln.cmpd.value);
            }
            this.GetDrawData_solidFill(ln.solidFill, drawLn.solidFill);
            if (ln.prstDash != null && XlsxBaseAttr.IsValid(ln.prstDash.val) == true)
            {
                drawLn.prstDash = ln.prstDash.val.value;
            }
            if (ln.headEnd != null)
            {
                if (XlsxBaseAttr.IsValid(ln.headEnd.type) == true)
                {
                    drawLn.headEnd_type = ln.headEnd.type.value;
                }
                if (XlsxBaseAttr.IsValid(ln.headEnd.len) == true)
                {
                    drawLn.headEnd_len = ln.headEnd.len.value;
                }
                if (XlsxBaseAttr.IsValid(ln.headEnd.w) == true)
                {
                    drawLn.headEnd_w = ln.headEnd.w.value;
                }
            }
            if (ln.tailEnd != null)
            {
                if (XlsxBaseAttr.IsValid(ln.tailEnd.type) == true)
                {
                    drawLn.tailEnd_type = ln.tailEnd.type.value;
                }
                if (XlsxBaseAttr.IsValid(ln.tailEnd.len) == true)
                {
                    drawLn.tailEnd_len = ln.tailEnd.len.value;
                }
                if (XlsxBaseAttr.IsValid(ln.tailEnd.w) == true)
                {
                    drawLn.tailEnd_w = ln.tailEnd.w.value;
                }
            }
            if (ln.noFill != null)
            {
                drawLn.isNoFill = true;
            }
            else if (ln.solidFill != null || ln.gradFill != null)
            {
                drawLn.isNoFill = false;
            }
            return true;
        }

        /// <summary>
        /// Pictures are searched for directly under each anchor, so pictures inside groups are not
        /// found. The name comparison is case-sensitive.
        /// </summary>
        internal bool CheckImageName(string name)
        {
            if (this.wsDr == null) return false;
            int no = 0;
            CT_twoCellAnchor child;
            for (; ; )
            {
                // no is passed by reference and increased after each anchor, so each pass resumes
                // after the previous anchor, and a null result ends the walk.
                child = (CT_twoCellAnchor)this.wsDr.GetMainNode("xdr:", ref no);
                if (child == null) break;
                int count = child.GetMainChildCount();
                int i;
                for (i = 0; i < count; i++)
                {
                    DrawParam drawParam = new DrawParam((XlsxBaseDrw)child.mainNodeList[i]);
                    if (drawParam.pic != null && drawParam.pic.nvPicPr != null && drawParam.pic.nvPicPr.cNvPr != null)
                    {
                        if (XlsxBaseAttr.IsValid(drawParam.pic.nvPicPr.cNvPr.name) != true) continue;
                        if (String.Compare(name, drawParam.pic.nvPicPr.cNvPr.name.value) == 0) return true;
                    }
                }
                no++;
            }
            return false;
        }

        /// <summary>
        /// Returns null when there is no tree, otherwise an array in document order that may be
        /// empty and may contain duplicate names. Grouped pictures are not listed.
        /// </summary>
        internal string[] ImageNames()
        {
            if (this.wsDr == null) return null;
            List<string> imageNames = new List<string>();
            int no = 0;
            CT_twoCellAnchor child;
            for (; ; )
            {
                child = (CT_twoCellAnchor)this.wsDr.GetMainNode("xdr:", ref no);
                if (child == null) break;
                int count = child.GetMainChildCount();
                int i;
                for (i = 0; i < count; i++)
                {
                    DrawParam drawParam = new DrawParam((XlsxBaseDrw)child.mainNodeList[i]);
                    if (drawParam.pic != null && drawParam.pic.nvPicPr != null && drawParam.pic.nvPicPr.cNvPr != null)
                    {
                        if (XlsxBaseAttr.IsValid(drawParam.pic.nvPicPr.cNvPr.name) != true) continue;
                        imageNames.Add(drawParam.pic.nvPicPr.cNvPr.name.value);
                    }
                }
                no++;
            }
            return imageNames.ToArray();
        }

        /// <summary>
        /// Only the first picture with that exact name is deleted. Its whole anchor is removed,
        /// together with any other objects in it, and relationships and image entries are left as
        /// they are.
        /// </summary>
        internal bool DeleteImage(string name)
        {
            bool bRet = false;
            if (this.wsDr == null) return bRet;
            int no = 0;
            CT_twoCellAnchor child;
            for (; ; )
            {
                child = (CT_twoCellAnchor)this.wsDr.GetMainNode("xdr:", ref no);
                if (child == null) break;
                int count = child.GetMainChildCount();
                int i;
                for (i = 0; i < count; i++)
                {
                    DrawParam drawParam = new DrawParam((XlsxBaseDrw)child.mainNodeList[i]);
                    if (drawParam.pic != null && drawParam.pic.nvPicPr != null && drawParam.pic.nvPicPr.cNvPr != null)
                    {
                        if (XlsxBaseAttr.IsValid(drawParam.pic.nvPicPr.cNvPr.name) != true) continue;
                        if (name == drawParam.pic.nvPicPr.cNvPr.name.value)
                        {
                            this.wsDr.RemoveChild(no, 1);
                            // The records are rebuilt from the changed tree so that drawValueList
                            // no longer lists the removed anchor.
                            this.LoadDrawTableAll();
                            return true;
                        }
                    }
                }
                no++;
            }
            return bRet;
        }

    }
}

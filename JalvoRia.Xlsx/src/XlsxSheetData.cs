/*
 * Wraps one worksheet and performs sheet-level edits on its parsed XML. These include block, row
 * and column copy and paste through the book's shared clip buffer, cell formatting by rebuilding
 * xf keys, and table and chart address fixes after row or column changes. It also handles
 * pictures, shapes, printer settings and view options. Most members forward to the CT_worksheet
 * tree, its sheetData cell iterator (start, then next) and XlsxBookData, which owns styles,
 * strings, zip entries and content types. A sheet is parsed by GetElementData, linked to its parts
 * by LoadRelationships and written back by SetElementData.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// Derives from XlsxDisposable; Dispose(bool) below releases the parsed worksheet and drops
	/// part references, guarded by the inherited disposed flag.
	/// </summary>
	internal class XlsxSheetData : XlsxDisposable
	{
		/// <summary>
		/// Collects the variable-name definitions that ClearVarName finds in cells and text boxes;
		/// GetVarIndexPosition and GetVarNameDef read them back.
		/// </summary>
		internal XlsxVarName varName = new XlsxVarName();

		/// <summary>
		/// Current sheet name; SetSheetName hands it to the book as the name to rename from, and
		/// GetSheetName returns it.
		/// </summary>
		internal string name = "";
		internal XlsxBookData xlsxBookData = null;
		/// <summary>
		/// Parsed worksheet tree; nearly every member dereferences it, so it must be set before
		/// use, and Dispose nulls it.
		/// </summary>
		internal CT_worksheet worksheet = null;
		/// <summary>
		/// Workbook-level sheet entry; GetSheetState reads its state attribute.
		/// </summary>
		internal CT_sheet sheet = null;
		/// <summary>
		/// Drawing part of the sheet, created by LoadRelationships, CreateDrawData or
		/// CopyRelationFile; while it is null, draw queries return 0, null or false.
		/// </summary>
		internal XlsxDrawing xlsxDrawing = null;
		internal XlsxComments xlsxComments = null;
		/// <summary>
		/// Zip entry of the sheet XML itself; its full name yields the .rels path, and
		/// SetElementData writes the worksheet into it.
		/// </summary>
		internal XmlsEntry xmlsEntry = null;
		/// <summary>
		/// Zip entry of the sheet's .rels part, set by LoadRelationships or CreateRelationFile.
		/// </summary>
		internal XmlsEntry relsXmlsEntry = null;
		internal CT_Relationship myOwnRelationship = null;
		/// <summary>
		/// Parsed relationship list of the sheet; TableModify and the printer-settings lookups
		/// dereference it directly, so it has to be loaded before they run.
		/// </summary>
		internal CT_Relationships sheetRelationships = null;
		/// <summary>
		/// Bit flags accumulated by book.GetRelationType for every relationship seen in
		/// LoadRelationships.
		/// </summary>
		internal uint validEntryFlags = 0;
		/// <summary>
		/// Passed as the last argument of ChangeCtrlAddress when BlockPaste shifts pasted formulas;
		/// read and set through GetChangeRefSheetFlg and SetChangeRefSheetFlg.
		/// </summary>
		internal bool isChangeRefSheet = false;
		/// <summary>
		/// When true, BlockPaste first calls SetMergeCell with deleteThisData over the whole target
		/// area; every SetMergeCell call also forwards this value to the worksheet.
		/// </summary>
		internal bool mergeCellAreaCheckMode = true;

		public XlsxSheetData()
			: base()
		{
		}

		/// <summary>
		/// Builds the wrapper and parses the worksheet XML from entry at once; xmlsEntry itself is
		/// not set here.
		/// </summary>
		public XlsxSheetData(XmlsEntry entry)
			: base()
		{
			GetElementData(entry);
		}

		/// <summary>
		/// The body runs once, guarded by the inherited disposed flag; only the managed branch
		/// disposes the worksheet tree, while drawing, comments and relationships just have their
		/// references dropped.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
					if (worksheet != null)
					{
						worksheet.Dispose();
						worksheet = null;
					}
                   
					xlsxDrawing = null;
					xlsxComments = null;
					sheetRelationships = null;
				}
				disposed = true;
			}
		}

		// Create session -------------------------------------------------------
		internal bool GetElementData(XmlsEntry entry)
		{
			// Creates the worksheet tree from entry with no parent; the method always returns
			// true.
			worksheet = new CT_worksheet(null, entry);

			return true;
		}

		// Convert to xlsx ------------------------------------------------------
		internal bool SetElementData(XmlsEntry entry)
		{
			// The drawing part and the .rels part are each written back into their own entry
			// before the worksheet; the result reflects only the worksheet write.
			if (xlsxDrawing != null)
			{
				xlsxDrawing.SetElementData(xlsxDrawing.xmlsEntry, xlsxDrawing.xmlsEntry.xlsxXml,
											xlsxDrawing.xmlsEntry.xlsxXml.namespaceURI);
			}
			if (relsXmlsEntry != null && sheetRelationships != null)
			{
				sheetRelationships.SetElementData(relsXmlsEntry, relsXmlsEntry.xlsxXml,
											relsXmlsEntry.xlsxXml.namespaceURI);
			}

			// Writes the worksheet into this object's xmlsEntry; false when no worksheet is
			// loaded.
			return (worksheet != null && worksheet.SetElementData(xmlsEntry, xmlsEntry.xlsxXml,
														entry.xlsxXml.namespaceURI));
		}

		// Load relationships ---------------------------------------------------
		internal bool LoadRelationships(int index)
		{
			// The rels entry is reset first, so a sheet without a .rels part ends with none;
			// sheetRelationships is not reset here.
			relsXmlsEntry = null;
			// The .rels path is derived from the sheet's own part name, so xmlsEntry must already
			// be set.
			InternalFileName ifn = new InternalFileName(xmlsEntry.fullName);
			String relationshipsFilePath = ifn.GetRelationsipsFileName();
			XmlsEntry xe = xlsxBookData.SearchEntry(null, relationshipsFilePath);
			if (xe == null)
			{
				return false;	// Not included .rels
			}
			relsXmlsEntry = xe;
			// The parsed list is kept for TableModify, CopyRelationFile and the printer-settings
			// methods.
			sheetRelationships = new CT_Relationships(relsXmlsEntry.xlsxXml.reader, null);

			XlsxBookData book = xlsxBookData;
			// Analyze relations
			int childCount = sheetRelationships.GetMainChildCount();
			// Each relationship gets its target entry resolved (null when the part is absent) and
			// its type classified; only a Drawing type triggers further work.
			for (int i = 0; i < childCount; i++)
			{
				CT_Relationship re = (CT_Relationship)sheetRelationships.mainNodeList[i];
				// RootPathConvert with false turns the relative Target into the package path used
				// to find the zip entry.
				re.xmlsEntry = book.SearchEntry(null, XlsxShared.RootPathConvert(re.Target.value, false));
				XlsxRelationType validType = book.GetRelationType(re.Type.value, ref validEntryFlags);
				switch (validType)
				{
					case XlsxRelationType.Drawing:
						// Only the first drawing relationship is loaded; later ones are left
						// unparsed.
						if (xlsxDrawing == null)
						{
							xlsxDrawing = new XlsxDrawing(re.xmlsEntry.xlsxXml.reader);
							xlsxDrawing.xlsxBookData = xlsxBookData;
							xlsxDrawing.xmlsEntry = re.xmlsEntry;
							xlsxDrawing.xmlsEntry.xlsxXml.isStrict = xlsxBookData.isStrict;
							// Loads the drawing's own relationships, then every anchor into
							// drawValueList, which GetDrawCount and GetDrawValue read just below.
							xlsxDrawing.LoadRelationships();
							xlsxDrawing.LoadDrawTableAll();
							// Search MaxId
							int drawCount = GetDrawCount();
							// maxId becomes the largest id among the loaded draw values, or 0 when
							// there are none; CreateDrawData raises it for each new object. Ids 2,
							// 5 and 3, for example, leave maxId at 5.
							xlsxDrawing.maxId = 0;
							for (index = 0; index < drawCount; index++)
							{
								XlsxDrawValue dv = GetDrawValue(index);
								if (dv != null)
								{
									if (xlsxDrawing.maxId < dv.id)
									{
										xlsxDrawing.maxId = dv.id;
									}
								}
							}
						}
						break;
				}
			}
			return true;
		}

		// Copy cell ------------------------------------------------------------
		internal bool CellClip(int sx, int sy)
		{
			// A single cell is a 1 by 1 block, so the buffer ends in Block mode.
			return BlockClip(sx, sy, 1, 1);
		}

		// Paste cell -----------------------------------------------------------
		internal bool CellPaste(int sx, int sy)
		{
			// Same as BlockPaste: the buffer's own width and height decide how much is pasted.
			return BlockPaste(sx, sy);
		}

		// Copy rows ------------------------------------------------------------
		internal bool RowClip(int sy, int count)
		{
			// Negative start rows and empty counts are refused before the buffer is touched.
			if (sy < 0 || count < 1)
			{
				return false;
			}
			// ey is inclusive, and 0xFFFFF is the last zero-based row, matching the 1048576 rows
			// ColumnClip passes as a full height. For sy 10 and count 3, ey is 12.
			int ey = sy + count - 1;
			if (ey > 0xFFFFF)
			{
				return false;
			}
			XlsxClipData cd = xlsxBookData.clipData;
			// BlockClip clears the buffer and copies every cell of these rows across all 16384
			// columns; row objects are added only afterwards, because that clear would drop them.
			BlockClip(0, sy, 16384, count);

			CT_row row;
			CT_row newRow;
			while (sy <= ey)
			{
				// Only existing rows are copied, so the list can be shorter than count; each copy
				// keeps its own ry, which RowPaste uses to place it.
				row = worksheet.sheetData.SelectRow(sy, false);
				if (row != null)
				{
					newRow = new CT_row();
					newRow.Copy(row);
					cd.rowList.Add(newRow);
				}
				sy++;
			}
			// In Row mode BlockPaste refuses the buffer; only RowPaste accepts it, until another
			// clip resets the mode.
			cd.clipMode = ClipMode.Row;	// Row mode
			return true;
		}

		// Paste rows -----------------------------------------------------------
		internal bool RowPaste(int sy)
		{
			XlsxClipData cd = xlsxBookData.clipData;
			// Only a buffer filled by RowClip is accepted.
			if (cd.clipMode != ClipMode.Row)
			{
				return false;
			}
			// Cells of the target rows are cleared, then the target rows themselves are removed
			// from last to first, so attributes of the old rows do not survive.
			BlockClear(0, sy, 16383, cd.ycnt);
			int i;
			for (i = cd.ycnt - 1; i >= 0; i--)
			{
				RemoveRow(sy + i);
			}
			for (i = 0; i < cd.rowList.Count; i++)
			{
				if (cd.rowList[i] != null)
				{
					// Each copied row keeps its distance from the clip start: with cd.sy 5, a row
					// at ry 7 and sy 20, iy is 22.
					int iy = cd.rowList[i].ry - cd.sy + sy;
					worksheet.sheetData.CreateRow(iy, cd.rowList[i]);
				}
			}
			// The mode is Block only for the BlockPaste call and is restored afterwards, so the
			// same row clip can be pasted again.
			cd.clipMode = ClipMode.Block;
			bool res = BlockPaste(0, sy);
			cd.clipMode = ClipMode.Row;
			return res;
		}

		// Insert rows ----------------------------------------------------------
		internal bool RowInsert(int sy, int count)
		{
			// Row and column inserts and deletes only reshape sheetData; tables and charts are
			// adjusted separately through the Table* methods.
			return worksheet.sheetData.RowInsert(sy, count);
		}

		// Delete rows ----------------------------------------------------------
		internal bool RowDelete(int sy, int count, bool condense)
		{
			// condense is passed through unchanged to sheetData.RowDelete.
			return worksheet.sheetData.RowDelete(sy, count, condense);
		}

		// Copy columns ---------------------------------------------------------
		internal bool ColumnClip(int sx, int count)
		{
			// Negative start columns and empty counts are refused before the buffer is touched.
			if (sx < 0 || count < 1)
			{
				return false;
			}
			int ex = sx + count - 1;
			XlsxClipData cd = xlsxBookData.clipData;
			// Copies every cell of the columns down all 1048576 rows; this also clears the buffer,
			// so column keys are collected only after it.
			BlockClip(sx, 0, count, 1048576);

			CT_col srcCol;
			while (sx <= ex)
			{
				// Each column present in the cols list yields one single-column key, with min and
				// max both sx, carrying style index and width; columns without a definition are
				// skipped.
				srcCol = SelectColumn(sx);
				if (srcCol != null)
				{
					ColumnKey newCol = new ColumnKey();
					newCol.min = sx;
					newCol.max = sx;
					if (XlsxBaseAttr.IsValid(srcCol.style))
					{
						// TryParse leaves 0 on failure, so a bad style gives index 0 and a bad
						// width gives 0.0.
						int.TryParse(srcCol.style.value, out newCol.style);
					}
					if (XlsxBaseAttr.IsValid(srcCol.width))
					{
						// The invariant culture makes the decimal point read the same under any
						// locale.
						double.TryParse(srcCol.width.value, NumberStyles.Float, CultureInfo.InvariantCulture, out newCol.width);
					}

					cd.colList.Add(newCol);
				}
				sx++;
			}
			cd.clipMode = ClipMode.Column;	// Column mode
			return true;
		}

		// Paste columns -------------------------------------------------------
		internal bool ColumnPaste(int sx)
		{
			XlsxClipData cd = xlsxBookData.clipData;
			// Only a buffer filled by ColumnClip is accepted; the mode is Block just for the
			// BlockPaste call and is then restored.
			if (cd.clipMode != ClipMode.Column)
			{
				return false;
			}
			cd.clipMode = ClipMode.Block;
			bool res = BlockPaste(sx, 0);
			cd.clipMode = ClipMode.Column;

			// The target column span is marked for removal first (deleteThisData), so definitions
			// of the old columns do not mix with the pasted ones.
			ColumnKey delCol = new ColumnKey();
			delCol.min = sx;
			delCol.max = sx + cd.xcnt - 1;
			delCol.deleteThisData = true;
			CreateColumn(delCol);

			for (int i = 0; i < cd.colList.Count; i++)
			{
				if (cd.colList[i] != null)
				{
					int orgMin = cd.colList[i].min;
					int orgMax = cd.colList[i].max;
					// Keys are moved to the target and put back afterwards so the clip stays
					// reusable. With cd.sx 3, a key at 4 and sx 10, the column is created at 11
					// and the key returns to 4.
					cd.colList[i].min = orgMin - cd.sx + sx;
					cd.colList[i].max = orgMax - cd.sx + sx;
					CreateColumn(cd.colList[i]);
					cd.colList[i].min = orgMin;
					cd.colList[i].max = orgMax;
				}
			}

			return res;
		}

		// Insert columns -------------------------------------------------------
		internal bool ColumnInsert(int sx, int count)
		{
			return worksheet.sheetData.ColumnInsert(sx, count);
		}

		// Delete columns -------------------------------------------------------
		internal bool ColumnDelete(int sx, int count, bool condense)
		{
			return worksheet.sheetData.ColumnDelete(sx, count, condense);
		}

		// Modify table ---------------------------------------------------------
		internal bool TableModify(int sx, int xModifyCount, int sy, int yModifyCount)
		{
			// Adjusts the parts tied to this sheet after a row or column insert or delete;
			// yModifyCount and xModifyCount are signed counts at sy and sx, positive for insert
			// and negative for delete. Charts reached through the drawing get their references
			// shifted. Tables get their ref, autofilter and column list updated, or are removed.
			XlsxBookData book = xlsxBookData;
			CT_Relationships re = sheetRelationships;
			int childCount = re.GetMainChildCount();
			// The walk runs backwards because a removed table relationship is taken out with
			// RemoveAt(i), which would otherwise shift entries not yet visited.
			for (int i = childCount - 1; i >= 0; i--)
			{
				CT_Relationship tmpRe = (CT_Relationship)re.mainNodeList[i];
				uint flags = 0;
				XlsxRelationType validType = book.GetRelationType(tmpRe.Type.value, ref flags);
				switch (validType)
				{
					case XlsxRelationType.Drawing:
						{
							// Without a loaded drawing or its relationships there are no charts to
							// update; continue moves on to the next sheet relationship.
							if (xlsxDrawing == null || xlsxDrawing.drawingRelationships == null)
							{
								continue;
							}
							CT_Relationships dre = xlsxDrawing.drawingRelationships;
							int childCount2 = dre.GetMainChildCount();
							for (int i2 = 0; i2 < childCount2; i2++)
							{
								CT_Relationship dtmpRe = (CT_Relationship)dre.mainNodeList[i2];
								XmlsEntry ce = book.SearchEntry(null, XlsxShared.RootPathConvert(dtmpRe.Target.value, false));
								if (ce == null)
								{
									continue;
								}
								uint dflags = 0;
								XlsxRelationType validType2 = book.GetRelationType(dtmpRe.Type.value, ref dflags);
								switch (validType2)
								{
									case XlsxRelationType.Chart:
										// Each non-zero count triggers one ChangeCtrlAddress call,
										// rows and columns in separate calls. The negated count
										// goes in the delete slots (third and fourth values) for a
										// delete, and the count goes in the insert slots (fifth
										// and sixth values) for an insert.
										DirectChangeChart chart = new DirectChangeChart();
										if (yModifyCount > 0)
										{
											chart.ChangeCtrlAddress(ce, xlsxBookData,
																	worksheet.ownSheetIndex,
																	0, sy, 0, 0,
																	0, yModifyCount, true);
										}
										if (yModifyCount < 0)
										{
											chart.ChangeCtrlAddress(ce, xlsxBookData,
																	worksheet.ownSheetIndex,
																	0, sy, 0, -yModifyCount,
																	0, 0, true);
										}
										if (xModifyCount > 0)
										{
											chart.ChangeCtrlAddress(ce, xlsxBookData,
																	worksheet.ownSheetIndex,
																	sx, 0, 0, 0,
																	xModifyCount, 0, true);
										}
										if (xModifyCount < 0)
										{
											chart.ChangeCtrlAddress(ce, xlsxBookData,
																	worksheet.ownSheetIndex,
																	sx, 0, -xModifyCount,
																	0, 0, 0, true);
										}
										break;
								}
							}
						}
						break;
					case XlsxRelationType.Table:
						{
							// A relationship whose table part cannot be found is skipped.
							XmlsEntry ce = book.SearchEntry(null, XlsxShared.RootPathConvert(tmpRe.Target.value, false));
							if (ce == null)
							{
								continue;
							}

							bool toDelete = false;
							// The table XML is re-read from the entry's raw bytes with a fresh
							// reader that skips comments and processing instructions.
							System.Xml.XmlReaderSettings reset = new System.Xml.XmlReaderSettings();
							reset.IgnoreComments = true;
							reset.IgnoreProcessingInstructions = true;
							ce.xlsxXml.reader = System.Xml.XmlReader.Create(
								new System.IO.MemoryStream(ce.fileData), reset);
							ce.xlsxXml.Attach();
							ce.xlsxXml.namespaceURI = ce.xlsxXml.reader.NamespaceURI;
							CT_table tab = new CT_table(ce.xlsxXml.reader, null);
							bool tableModifyFlag = false;
							// Table corners before any change; tsx becomes -1 when the ref does
							// not parse, and the column arithmetic below uses these pre-change
							// values.
							int tsx = -1;
							int tsy = -1;
							int tex = -1;
							int tey = -1;
							if (tab.reference.value != null)
							{
								String refStr = tab.reference.value;
								int sflg = -1;
								int eflg = -1;
								if (!XlsxShared.A1toXYW(refStr, ref tsx, ref tsy, ref tex, ref tey, ref sflg, ref eflg))
								{
									tsx = -1;
								}
								// Modify of table for modify in sheet
								int flg;
								// The code treats a result of 1 as the ref having changed and 2 as
								// the table being deleted; 0 stands for no row change.
								if (yModifyCount > 0)
								{
									flg = FormulaCtrl.ChangeAddressRef(0, sy, 0, 0, 0, yModifyCount, ref refStr);
								}
								else if (yModifyCount < 0)
								{
									flg = FormulaCtrl.ChangeAddressRef(0, sy, 0, -yModifyCount, 0, 0, ref refStr);
								}
								else
								{
									flg = 0;
								}
								if (flg == 2)
								{
									toDelete = true;
								}
								if (flg == 1)
								{
									tab.reference.value = refStr;
									tableModifyFlag = true;
									// The autofilter range is shifted the same way, but only after
									// the table ref itself changed; its result is not used.
									if (tab.autoFilter != null && tab.autoFilter.reference.value != null)
									{
										if (yModifyCount > 0)
										{
											flg = FormulaCtrl.ChangeAddressRef(0, sy,
																	0, 0, 0, yModifyCount,
																	ref tab.autoFilter.reference.value);
										}
										else if (yModifyCount < 0)
										{
											flg = FormulaCtrl.ChangeAddressRef(0, sy,
																	0, -yModifyCount, 0, 0,
																	ref tab.autoFilter.reference.value);
										}
									}
								}
								// Column changes run on refStr after the row change, so both
								// directions can be applied in one call; flg is reassigned here.
								if (xModifyCount > 0)
								{
									flg = FormulaCtrl.ChangeAddressRef(sx, 0, 0, 0, xModifyCount, 0, ref refStr);
								}
								else if (xModifyCount < 0)
								{
									flg = FormulaCtrl.ChangeAddressRef(sx, 0, -xModifyCount, 0, 0, 0, ref refStr);
								}
								else
								{
									flg = 0;
								}
								if (flg == 2)
								{
									toDelete = true;
								}
								if (flg == 1)
								{
									tab.reference.value = refStr;
									tableModifyFlag = true;
									if (tab.autoFilter != null && tab.autoFilter.reference.value != null)
									{
										if (xModifyCount > 0)
										{
											flg = FormulaCtrl.ChangeAddressRef(sx, 0,
																	0, 0, xModifyCount, 0,
																	ref tab.autoFilter.reference.value);
										}
										else if (xModifyCount < 0)
										{
											flg = FormulaCtrl.ChangeAddressRef(sx, 0,
																	-xModifyCount, 0, 0, 0,
																	ref tab.autoFilter.reference.value);
										}
									}
									// On column delete, table columns whose absolute column (tsx
									// plus index) falls in [sx, sx+rcount) are removed as one
									// contiguous run. With tsx 2, sx 3 and count 2, indexes 1 and
									// 2 qualify: remStart 1, remCount 2.
									if (tab.tableColumns != null && xModifyCount < 0)
									{
										int remStart = -1;
										int remCount = 0;
										int childCount2 = tab.tableColumns.GetMainChildCount();
										int rcount = -xModifyCount;
										for (int i2 = 0; i2 < childCount2; i2++)
										{
											if (tsx + i2 >= sx)
											{
												CT_tableColumn tc = (CT_tableColumn)tab.tableColumns.mainNodeList[i2];
												if (tsx + i2 < sx + rcount)
												{
													if (remStart < 0)
													{
														remStart = i2;
													}
													remCount++;
												}
											}
										}
										if (remCount != 0)
										{
											tab.tableColumns.RemoveChild(remStart, remCount);
											// The count attribute is rewritten from the remaining
											// children so it matches the list.
											tab.tableColumns.count.value = tab.tableColumns.GetMainChildCount().ToString();
										}
									}

									if (tab.tableColumns != null && xModifyCount > 0)
									{
										// New table columns are added only when sx lies after the
										// table's first column and no further than its last.
										if (tsx < sx && sx <= tex)
										{
											int saveCount = tab.tableColumns.GetMainChildCount();
											int newCount = xModifyCount;
											int maxIdNo = -1;
											// New ids continue after the largest existing id; ids
											// that do not parse count as 0.
											for (int i2 = 0; i2 < saveCount; i2++)
											{
												CT_tableColumn ctc = (CT_tableColumn)tab.tableColumns.mainNodeList[i2];
												int nowId = 0;
												int.TryParse(ctc.id.value, out nowId);
												if (nowId > maxIdNo)
												{
													maxIdNo = nowId;
												}
											}
											// Each new column gets the next id and a name built
											// from it. It is inserted at its position inside the
											// table, and that name is written as the header cell
											// in row tsy. With tsx 2, tex 5, sx 4, count 2 and ids
											// up to 5, ids 6 and 7 go to positions 2 and 3 with
											// headers at columns 4 and 5.
											for (int i2 = 0; i2 < newCount; i2++)
											{
												CT_tableColumn nNode = new CT_tableColumn();
												nNode.SetParent(tab.tableColumns, "tableColumn");
												maxIdNo++;
												nNode.id.value = string.Format("{0}", maxIdNo);
												nNode.name.value = string.Format("列{0}", maxIdNo);
												nNode.LearnAttribute("id", null, nNode.id, false, -1);
												nNode.LearnAttribute("name", null, nNode.name, false, -1);
												tab.tableColumns.AddChild(nNode, sx - tsx + i2, null);
												WriteValue(sx + i2, tsy, -1, nNode.name.value);
											}
											tab.tableColumns.count.value = tab.tableColumns.GetMainChildCount().ToString();
										}
									}
								}
							}
							// The table XML is written back only when something changed; a table
							// marked for deletion is removed below either way.
							if (tableModifyFlag)
							{
								tab.SetElementData(ce, ce.xlsxXml, ce.xlsxXml.namespaceURI);
							}
							tab = null;
							if (toDelete)
							{
								// Removal drops the content type override, the relation data named
								// after the part, its bytes and its zip entry, then the sheet's
								// relationship node, and marks the list modified.
								book.RemoveOverride(ce.fullName);
								InternalFileName ifn = new InternalFileName(ce.fullName);
								String relPath = ifn.GetRelationsipsFileName();
								book.DeleteRelation(ifn);
								ce.fileData = null;
								book.baseXlsxZip.Remove(ce);
								re.mainNodeList[i] = null;
								re.mainNodeList.RemoveAt(i);
								re.SetModify();
							}
						}
						break;
				}
			}
			return true;
		}

		// Modify table for addding rows ----------------------------------------
		internal bool TableRowInsert(int sy, int count)
		{
			// Row and column wrappers pass the count positive for an insert and negated for a
			// delete, leaving the other axis at 0.
			return TableModify(0, 0, sy, count);
		}

		// Modify table for deleteing rows --------------------------------------
		internal bool TableRowDelete(int sy, int count)
		{
			return TableModify(0, 0, sy, -count);
		}

		// Modify table for insert columns ----------------------------------------
		internal bool TableColumnInsert(int sx, int count)
		{
			return TableModify(sx, count, 0, 0);
		}

		// Modify table for deleting columns ----------------------------------------
		internal bool TableColumnDelete(int sx, int count)
		{
			return TableModify(sx, -count, 0, 0);
		}

		// Copy block ---------------------------------------------------------
		internal bool BlockClip(int sx, int sy, int xCount, int yCount)
		{
			// Validates the rectangle, resets the shared clip buffer and records origin and size.
			// It then copies each existing cell inside the rectangle, plus the merged areas
			// overlapping it. Cells keep their own rx and ry, which the paste methods offset
			// against cd.sx and cd.sy.
			if (sx < 0 || sy < 0 || xCount < 1 || yCount < 1)
			{
				return false;
			}
			// ex and ey are inclusive ends; 0x3FFF and 0xFFFFF are the last zero-based column and
			// row.
			int ex = sx + xCount - 1;
			int ey = sy + yCount - 1;
			if (ex > 0x3FFF || ey > 0xFFFFF)
			{
				return false;
			}
			XlsxClipData cd = xlsxBookData.clipData;
			cd.Clear();

			cd.sheetId = worksheet.ownSheetIndex;		// This sheet index
			cd.sx = sx;
			cd.sy = sy;
			cd.xcnt = xCount;
			cd.ycnt = yCount;

			// start positions the sheetData iterator; from here on sx and sy are overwritten by
			// next, so the origin survives only in cd.sx and cd.sy.
			bool flg = start(cd.sx, cd.sy);

			int maxSharedId = worksheet.sheetData.maxSharedIndex;
			// One slot per shared formula index, 0 to maxSharedIndex; a slot is set once the base
			// cell of that index (the one with rsx >= 0) is met inside the block.
			char[] sharedCheckList = new char[maxSharedId + 1];

			while (flg)
			{
				CT_row rowClass = null;
				CT_c cellClass = null;
				flg = next(ref sx, ref sy, ref rowClass, ref cellClass);
				// next yields cells in row order; the loop stops at the first cell below ey, and
				// cells left or right of the block are skipped.
				if (!flg || sy > ey)
				{
					break;
				}
				if (sx >= cd.sx && sx <= ex)
				{
					CT_c cell = new CT_c();
					cell.Copy(cellClass);
					cd.blockList.Add(cell);	// Add to list
					// A dependent cell of a shared formula gets the formula expanded from the base
					// if that base has not yet been met in the block, so the copy keeps a full
					// formula. Cells after their base keep the shared reference.
					if (cellClass.f != null
						&& cellClass.f.internalsi >= 0
						&& cellClass.f.internalsi <= maxSharedId)
					{
						if (cellClass.f.rsx >= 0)
						{
							sharedCheckList[cellClass.f.internalsi] = (char)1;		// Ref add
						}
						if (sharedCheckList[cellClass.f.internalsi] != 1)
						{
							CT_c baseCell = xlsxBookData.GetSharedFomulaBase(
												worksheet.ownSheetIndex, cellClass.f.internalsi);
							ExpandSharedFormula(cell, baseCell, false);
						}
					}
				}
			}

			// Clip for merge cell list
			int mergeCellCount = GetMergeCellCount();
			// erx and ery are exclusive ends here. Each merged area overlapping the block is
			// clipped to it and stored relative to the origin. With origin (2,3), size 4 by 2 and
			// a merge from (1,2) to (7,3), the stored rect is sx 0, ex 3, sy 0, ey 0.
			if (mergeCellCount > 0)
			{
				int srx = cd.sx;
				int erx = srx + cd.xcnt;
				int sry = cd.sy;
				int ery = sry + cd.ycnt;
				for (int i = 0; i < mergeCellCount; i++)
				{
					int csx = -1;
					int csy = -1;
					int cex = -1;
					int cey = -1;
					GetMergeCell(i, ref csx, ref csy, ref cex, ref cey);
					if (cex >= srx && csx < erx &&
						cey >= sry && csy < ery)
					{
						if (csx < srx)
						{
							csx = srx;
						}
						if (csy < sry)
						{
							csy = sry;
						}
						if (cex >= erx)
						{
							cex = erx - 1;
						}
						if (cey >= ery)
						{
							cey = ery - 1;
						}
						RectArea rectArea = new RectArea();
						rectArea.sx = csx - srx;
						rectArea.ex = cex - srx;
						rectArea.sy = csy - sry;
						rectArea.ey = cey - sry;
						cd.mergeList.Add(rectArea);
					}
				}
			}

			// Block mode is set last; RowClip and ColumnClip override it after calling this.
			cd.clipMode = ClipMode.Block;
			return true;
		}

		// Clear block --------------------------------------------------------
		internal bool BlockClear(int sx, int sy, int xCount, int yCount)
		{
			// Removes every existing cell in the rectangle after clearing the calculation-chain
			// entries for it; the bounds rules match BlockClip.
			if (sx < 0 || sy < 0 || xCount < 1 || yCount < 1)
			{
				return false;
			}
			int ex = sx + xCount - 1;
			int ey = sy + yCount - 1;
			if (ex > 0x3FFF || ey > 0xFFFFF)
			{
				return false;
			}
			int sxx = -1;
			int syy = -1;
			bool flg = start(sx, sy);

			// Cells are collected first and removed afterwards, which keeps the rows unchanged
			// while next walks them.
			List<CT_c> removeList = new List<CT_c>();

			// Change Calc chain for cell deleteion ---------------------
			xlsxBookData.CalcChainClear(worksheet, sx, sy, ex, ey);

			CT_row rowClass = null;
			while (flg)
			{
				CT_c cellClass = null;
				flg = next(ref sxx, ref syy, ref rowClass, ref cellClass);
				if (!flg || syy > ey)
				{
					break;
				}
				if (sxx >= sx && sxx <= ex)
				{
					removeList.Add(cellClass); // Add to clear list
				}
			}
			// Delete a cells in delete list	
			rowClass = null;
			// Removal runs from the last collected cell back, reusing the row object while
			// consecutive cells share a row; a missing row is skipped.
			for (int i = removeList.Count - 1; i >= 0; i--)
			{
				CT_c rcell = removeList[i];
				sxx = rcell.rx;
				syy = rcell.ry;
				if (rowClass == null || rowClass.ry != syy)
				{
					rowClass = SelectRow(syy, false);
				}
				if (rowClass != null)
				{
					rowClass.RemoveCell(sxx);
				}
			}
			removeList.Clear();

			return true;
		}

		// Paste block --------------------------------------------------------
		internal bool BlockPaste(int sx, int sy)
		{
			// Clears the target, recreates each clipped cell at the offset it had from cd.sx and
			// cd.sy, then walks the pasted area to shift formulas and re-index shared formulas.
			// Finally it restores merges. The target must end within column 0x3FFF and row
			// 0xFFFFF.
			XlsxClipData cd = xlsxBookData.clipData;
			if (cd.clipMode != ClipMode.Block)
			{
				return false;
			}
			if ((sx + cd.xcnt - 1) > 0x3FFF)
			{
				return false;
			}
			if ((sy + cd.ycnt - 1) > 0xFFFFF)
			{
				return false;
			}
			int sxx = -1, syy = -1;

			BlockClear(sx, sy, cd.xcnt, cd.ycnt);
			CT_row rowClass = null;
			for(int i = 0; i < cd.blockList.Count; i++)
			{
				CT_c src = cd.blockList[i];
				// With cd.sx 1, a clipped cell at rx 3 and sx 10 lands at column 12; rows map the
				// same way.
				sxx = cd.blockList[i].rx - cd.sx + sx;
				syy = cd.blockList[i].ry - cd.sy + sy;
				if (rowClass == null || rowClass.ry != syy)
				{
					// Rows are created on demand; the cached row is reused while consecutive cells
					// share a row.
					rowClass = SelectRow(syy, true);
				}
				rowClass.CreateCell(sxx, src, true);
			}
			int srx = sx + cd.xcnt - 1;
			int sry = sy + cd.ycnt - 1;

			bool flg = start(sx, sy);
			while (flg)
			{
				CT_row rowClassX = null;
				CT_c cellClassX = null;
				flg = next(ref sxx, ref syy, ref rowClassX, ref cellClassX);
				if (!flg || syy > sry)
				{
					break;
				}
				if (sxx >= sx && sxx <= srx)
				{
					if (cellClassX != null && cellClassX.f != null)
					{
						// xc and yc are the paste offset: clip origin (1,1) and target (10,4) give
						// xc 9 and yc 3, and formula references move by that amount.
						int xc = sx - cd.sx;
						int yc = sy - cd.sy;
						// Single formula control position set
						if (cellClassX.f != null)
						{
							cellClassX.f.LoadCtrlString();
							cellClassX.f.ChangeCtrlAddress(
									worksheet.ownSheetIndex, 0, 0, 0, 0,
									xc, yc, false, isChangeRefSheet);
						}
						// Array formula control position set
						if (XlsxBaseAttr.IsValid(cellClassX.f.t) &&
							string.Compare(cellClassX.f.t.value, "array") == 0
							&& XlsxBaseAttr.IsValid(cellClassX.f.reference)
							)
						{
							{
								// An array formula keeps one range; its corners are shifted, and
								// the ref text is rebuilt only when ChangeAddressXYW reports a
								// change.
								CT_f f = cellClassX.f;
								int achg = FormulaCtrl.ChangeAddressXYW(0, 0, 0, 0,
										xc, yc, ref f.rsx, ref f.rsy, 3, ref f.rex, ref f.rey, 3, false);
								if (achg != 0)
								{
									f.reference.value = XlsxShared.SetRefAddress(f.rsx, f.rsy, f.rex, f.rey);
								}
							}
						}
						// Shared formula control position set				
						else if (XlsxBaseAttr.IsValid(cellClassX.f.si) &&
							XlsxBaseAttr.IsValid(cellClassX.f.reference))
						{
							// Create new shared formula index
							int oldIndex = cellClassX.f.internalsi;
							((CT_sheetData)cellClassX.parent.parent).maxSharedIndex++;
							// A pasted shared-formula base gets a fresh index one above the
							// sheet's maximum, so it stays apart from the group it was copied
							// from; oldIndex is kept to find its dependents.
							cellClassX.f.internalsi = ((CT_sheetData)cellClassX.parent.parent).maxSharedIndex;
							cellClassX.f.si.value = cellClassX.f.internalsi.ToString();
							CT_f f = cellClassX.f;
							int achg = FormulaCtrl.ChangeAddressXYW(0, 0, 0, 0,
										xc, yc, ref f.rsx, ref f.rsy, 3, ref f.rex, ref f.rey, 3, false);
							if (achg != 0)
							{
								f.reference.value = XlsxShared.SetRefAddress(f.rsx, f.rsy, f.rex, f.rey);
								f.SetSharedRef();
							}
							// Dependents inside the pasted area that still carry the old index are
							// moved to the new one by sharing the base's si attribute; cells of
							// the range outside the pasted area are left alone.
							for (int y = cellClassX.f.rsy; y <= cellClassX.f.rey; y++)
							{
								if (y < sy)
								{
									continue;
								}
								if (y > sry)
								{
									break;
								}
								for (int x = cellClassX.f.rsx; x <= cellClassX.f.rex; x++)
								{
									if (x < sx)
									{
										continue;
									}
									if (x > srx)
									{
										break;
									}
									CT_c cellClassY = worksheet.sheetData.SelectCell(x, y);
									if (cellClassY != null &&
										cellClassY.f != null &&
										cellClassY.f.si != null &&
										cellClassY.f.internalsi == oldIndex)
									{
										cellClassY.f.internalsi = cellClassX.f.internalsi;
										cellClassY.f.si = cellClassX.f.si;
										cellClassY.f.LearnAttribute("si", null, cellClassX.f.si, true, -1);
									}
								}
							}
						}
					}
				}
			}
			// Merges in the target area are first handled with deleteThisData true, then each
			// clipped merge is re-created offset by the target origin.
			if (mergeCellAreaCheckMode)
			{
				SetMergeCell(sx, sy, srx, sry, true);
			}
			int chkCount = cd.mergeList.Count;
			if (chkCount > 0)
			{
				for (int i = 0; i < chkCount; i++)
				{
					RectArea rArea = cd.mergeList[i];
					SetMergeCell(rArea.sx + sx, rArea.sy + sy, rArea.ex + sx, rArea.ey + sy, false);
				}
			}
			return true;
		}

		// A border line ----------------------------------------------------------
		internal bool BorderLine(int sx, int sy, int ex, int ey,
									BorderDefine borderDefine, int borderPosition)
		{
			// Sets one border edge on every cell of the range. Positions 0 to 6 are accepted; the
			// wrappers below use 0 left, 1 right, 2 top and 3 bottom.
			if (borderDefine == null)
			{
				return false;
			}
			BorderKey borderKey = new BorderKey();
			if (borderPosition < 0 || borderPosition >= 7)
			{
				return false;
			}
			// Other positions of the fresh key keep their defaults, and MixBorderKey copies only
			// positions with styleNo above 0 onto the cell's existing border.
			borderKey.pos[borderPosition] = borderDefine;
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeBorder, borderKey);
		}

		// A over line ------------------------------------------------------------
		internal bool OverLine(int sx, int sy, int ex, int ey, BorderDefine borderDefine)
		{
			return BorderLine(sx, sy, ex, ey, borderDefine, 2); // Top
		}

		// A under line -----------------------------------------------------------
		internal bool UnderLine(int sx, int sy, int ex, int ey, BorderDefine borderDefine)
		{
			return BorderLine(sx, sy, ex, ey, borderDefine, 3); // Bottom
		}

		// A right line -----------------------------------------------------------
		internal bool RightLine(int sx, int sy, int ex, int ey, BorderDefine borderDefine)
		{
			return BorderLine(sx, sy, ex, ey, borderDefine, 1); // Right
		}

		// A left line ------------------------------------------------------------
		internal bool LeftLine(int sx, int sy, int ex, int ey, BorderDefine borderDefine)
		{
			return BorderLine(sx, sy, ex, ey, borderDefine, 0); // Left
		}

		// A Diagonal line --------------------------------------------------------
		internal bool DiagLine(int sx, int sy, int ex, int ey,
								BorderDefine borderDefine, int ud)
		{
			BorderKey borderKey = new BorderKey();
			borderKey.pos[4] = borderDefine;
			// Only the two low bits of ud are kept as diagonal flags; the line goes in position 4,
			// which MixBorderKey pairs with those flags.
			ud &= 0x03;
			borderKey.diagonal = (uint)ud;
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeBorder, borderKey);
		}

		// A top and bottom and left and right line -------------------------------
		internal bool LtcLine(int sx, int sy, int ex, int ey, BorderDefine borderDefine)
		{
			BorderKey borderKey = new BorderKey();
			// The same definition fills left, right, top and bottom, so every cell in the range
			// gets all four edges.
			borderKey.pos[0] = borderKey.pos[1] = borderKey.pos[2] = borderKey.pos[3] = borderDefine;
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeBorder, borderKey);
		}

		// A box line -------------------------------------------------------------
		internal bool BoxLine(int sx, int sy, int ex, int ey, BorderDefine borderDefine)
		{
			// A single cell (ex and ey are -1 or equal to the start) gets all four edges.
			// Otherwise only the outer edges are drawn, in the order top, left, right, bottom,
			// stopping at the first failure.
			if ((ex == -1 || sx == ex) && (ey == -1 || sy == ey))
			{
				return LtcLine(sx, sy, ex, ey, borderDefine);
			}
			bool flg;
			if ((flg = OverLine(sx, sy, ex, sy, borderDefine)) == false)
			{
				return flg;
			}
			if ((flg = LeftLine(sx, sy, sx, ey, borderDefine)) == false)
			{
				return flg;
			}
			if ((flg = RightLine(ex, sy, ex, ey, borderDefine)) == false)
			{
				return flg;
			}
			if ((flg = UnderLine(sx, ey, ex, ey, borderDefine)) == false)
			{
				return flg;
			}
			return true;
		}

		// A border clear ---------------------------------------------------------
		internal bool BorderClear(int sx, int sy, int ex, int ey)
		{
			// A null key makes MixBorderKey reset the border index to 0 and clear the border apply
			// bit.
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeBorder, (BorderKey)null);
		}

		// Page margins -----------------------------------------------------------
		internal bool SetPageMargins(double left, double right, double top, double bottom,
										double header, double footer)
		{
			// Page margin, page setup and print option calls forward unchanged to the worksheet
			// tree.
			return worksheet.SetPageMargins(left, right, top, bottom, header, footer);
		}

		internal bool GetPageMargins(ref double left, ref double right, ref double top,
										ref double bottom, ref double header, ref double footer)
		{
			return worksheet.GetPageMargins(ref left, ref right, ref top, ref bottom, ref header, ref footer);
		}

		// Page setup -------------------------------------------------------------
		internal bool SetPageSetup(int paperSize, int scale, int orientation, int pageOrder)
		{
			return worksheet.SetPageSetup(paperSize, scale, orientation, pageOrder);
		}

		internal bool GetPageSetup(ref int paperSize, ref int scale, ref int orientation, ref int pageOrder)
		{
			return worksheet.GetPageSetup(ref paperSize, ref scale, ref orientation, ref pageOrder);
		}

		// Page configration ------------------------------------------------------
		internal bool SetPrintOptions(int centerMode)
		{
			return worksheet.SetPrintOptions(centerMode);
		}

		internal bool GetPrintOptions(ref int centerMode)
		{
			return worksheet.GetPrintOptions(ref centerMode);
		}

		// Get column XfNo --------------------------------------------------------
		internal int GetColXfNo(int sx)
		{
			return worksheet.GetColXfNo(sx);
		}

		// Get row XfNo --------------------------------------------------------
		internal int GetRowXfNo(int sy)
		{
			return worksheet.sheetData.GetRowXfNo(sy);
		}

		// Set font attribute -----------------------------------------------------
		internal bool SetFont(int sx, int sy, int ex, int ey, FontKey fontKey)
		{
			// Each style setter runs ChangeXfno over the range with its own mode; a null key
			// resets that part of the style.
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeFont, (object)fontKey);
		}

		// Set fill style ---------------------------------------------------------
		internal bool SetFill(int sx, int sy, int ex, int ey, FillKey fillKey)
		{
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeFill, (object)fillKey);
		}

		// Set numFmt -------------------------------------------------------------
		internal bool SetNumFmt(int sx, int sy, int ex, int ey, NumFmtKey numFmtKey)
		{
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeNumFmt, (object)numFmtKey);
		}

		// Set cellStyle ------------------------------------------------------
		internal bool SetCellStyle(int sx, int sy, int ex, int ey, CellStyleKey cellStyleKey)
		{
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeCellStyle, (object)cellStyleKey);
		}

		// Set alignment attribute ------------------------------------------------
		internal bool SetAlignment(int sx, int sy, int ex, int ey, AlignmentKey alignmentKey)
		{
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeAlignment, (object)alignmentKey);
		}

		// Set protection attribute ------------------------------------------------
		internal bool SetProtection(int sx, int sy, int ex, int ey, ProtectionKey protectionKey)
		{
			return ChangeXfno(sx, sy, ex, ey, ChangeXfnoMode.ChangeProtection, (object)protectionKey);
		}

		// Clear variable names ---------------------------------------------------
		internal bool ClearVarName()
		{
			// Scans every cell from the top-left for text that XlsxVarName.IsKeyWord accepts. Each
			// match is recorded as a variable definition with position and style, and the cell is
			// emptied but keeps its style. Single-paragraph text boxes are handled the same way.
			// Bits of XlsxVarName.insertMode switch sources off: 4 for shared-string cells, 1 for
			// str cells, 2 for text boxes.
			int sx = -1;
			int sy = -1;
			bool flg = start(0, 0);
			XlsxCellValue val = new XlsxCellValue();
			val.valueType = XlsxCellValueType.Clear;
			while (flg)
			{
				CT_row row = null;
				CT_c c = null;
				flg = next(ref sx, ref sy, ref row, ref c);
				if (flg == false)
				{
					break;
				}
				// A cell with vMode set holds the shared string index in vValue; otherwise the
				// index is parsed from the v node text below.
				if (c.vMode != 0 && c.t != null && string.Compare(c.t.value, "s") == 0)
				{
					if ((XlsxVarName.insertMode & 4) == 0)
					{
						int x = c.vValue;
						String name = xlsxBookData.GetSharedString(x);
						if (XlsxVarName.IsKeyWord(name))
						{
							XlsxVarNameDef nameDef = new XlsxVarNameDef();
							nameDef.name = name;
							nameDef.sx = c.rx;
							nameDef.sy = c.ry;
							nameDef.xf = c.internals;
							// SearchVarNameNo is called with true to record the definition; the
							// cell's style index goes into xf.
							varName.SearchVarNameNo(nameDef, true);

							// The cleared cell keeps its xf index only when it had an s attribute;
							// otherwise -1 is passed.
							val.xfno = XlsxBaseAttr.IsValid(c.s) ? c.internals : -1;
							c.ClearCell(val);
						}
					}
				}
				else if (c.t != null && c.v != null)
				{
					if ((XlsxVarName.insertMode & 4) == 0 && string.Compare(c.t.value, "s") == 0)
					{
						int x = 0;
						int.TryParse(c.v.nodeValue, out x);
						string name = xlsxBookData.GetSharedString(x);
						if (XlsxVarName.IsKeyWord(name))
						{
							XlsxVarNameDef nameDef = new XlsxVarNameDef();
							nameDef.name = name;
							nameDef.sx = c.rx;
							nameDef.sy = c.ry;
							nameDef.xf = c.internals;
							varName.SearchVarNameNo(nameDef, true);

							val.xfno = XlsxBaseAttr.IsValid(c.s) ? c.internals : -1;
							c.ClearCell(val);
						}
					}
					else if ((XlsxVarName.insertMode & 1) == 0 && string.Compare(c.t.value, "str") == 0)
					{
						// A str cell holds its text in v directly, so no shared string lookup is
						// needed.
						if (XlsxVarName.IsKeyWord(c.v.nodeValue))
						{
							XlsxVarNameDef nameDef = new XlsxVarNameDef();
							nameDef.name = c.v.nodeValue;
							nameDef.sx = c.rx;
							nameDef.sy = c.ry;
							nameDef.xf = c.internals;
							varName.SearchVarNameNo(nameDef, true);

							val.xfno = XlsxBaseAttr.IsValid(c.s) ? c.internals : -1;
							c.ClearCell(val);
						}
					}
				}
			}
			if ((XlsxVarName.insertMode & 2) == 0)
			{
				int dcount = GetDrawCount();
				for (int i = 0; i < dcount; i++)
				{
					XlsxDrawValue dv = GetDrawValue(i);
					if (dv != null)
					{
						// Only text boxes with exactly one paragraph are considered, and the first
						// run must pass IsKeyWord.
						if (dv.isTextBox && dv.txBody.ps.Count == 1)
						{
							XlsxDrawTxBody_p p = dv.txBody.ps[0];
							int pcount = p.rs.Count;
							if (pcount >= 1)
							{
								XlsxDrawTxBody_r r = p.rs[0];
								if (r != null && r.t != null)
								{
									if (XlsxVarName.IsKeyWord(r.t))
									{
										CT_txBody ctb = dv.txBody_DontTouch;
										if (ctb != null)
										{
											XlsxVarNameDef nameDef = new XlsxVarNameDef();
											nameDef.name = r.t;
											if (pcount >= 2)
											{
												// When the text is split across runs, the first run
												// must equal keyWord exactly; the name is then all
												// runs joined, skipping runs with null text.
												if (string.Compare(r.t, XlsxVarName.keyWord) != 0)
												{
													continue;
												}
												System.Text.StringBuilder sb = new System.Text.StringBuilder(r.t);
												for (int x = 1; x < pcount; x++)
												{
													XlsxDrawTxBody_r rr = p.rs[x];
													if (rr != null && rr.t != null)
													{
														sb.Append(rr.t);
													}
												}
												nameDef.name = sb.ToString();
											}
											// The text box is emptied, and the definition is
											// marked as a text box: positions and xf are -1,
											// txtBoxId is 1 and the body is kept.
											ctb.ChangeString("");
											nameDef.sx = nameDef.sy = nameDef.xf = -1;
											nameDef.txtBoxId = 1; // Is text box
											nameDef.txBody = ctb;
											varName.SearchVarNameNo(nameDef, true);

											if (pcount >= 2)
											{
												// Runs after the first are removed back to front so
												// the remaining indexes stay valid.
												for (int x = pcount - 1; x > 0; x--)
												{
													p.rs[x] = null;
													p.rs.RemoveAt(x);
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			return true;
		}

		// Get row height ---------------------------------------------------------
		internal bool GetRowHeight(int sy, ref double rowHeight)
		{
			return GetRowHeight(sy, ref rowHeight, false);
		}

		/// <summary>
		/// sy -1 asks for the sheet default height. The result is true with a height (0 for a
		/// hidden row or a zero-height default), or false when nothing decides it; rowHeight starts
		/// at -1.
		/// </summary>
		internal bool GetRowHeight(int sy, ref double rowHeight, bool ignoreZeroHeight)
		{
			rowHeight = -1.0;
			if (sy == -1)
			{	// Sheet default height
				if (worksheet != null && worksheet.sheetFormatPr != null &&
					worksheet.sheetFormatPr.defaultRowHeight.value != null)
				{
					// ignoreZeroHeight lets a caller read the stored default even when zeroHeight
					// is set.
					if (XlsxBaseAttr.IsValid(worksheet.sheetFormatPr.zeroHeight) &&
						(worksheet.sheetFormatPr.zeroHeight.value == "1" || worksheet.sheetFormatPr.zeroHeight.value == "true") &&
						(!ignoreZeroHeight))
					{
						rowHeight = 0;
					}
					else
					{
						double.TryParse(worksheet.sheetFormatPr.defaultRowHeight.value, NumberStyles.Float, CultureInfo.InvariantCulture, out rowHeight);
					}
					return true;
				}
				return false;
			}
			if (worksheet != null && worksheet.sheetData != null)
			{
				// A missing row gives false. For an existing row, hidden wins over ht, and a row
				// with neither returns false unless the sheet's zeroHeight is set.
				CT_row rowSel = worksheet.sheetData.SelectRow(sy, false);
				if (rowSel == null)
				{
					return false;
				}
				// Row hidden
				if (XlsxBaseAttr.IsValid(rowSel.hidden) && (rowSel.hidden.value == "1" || rowSel.hidden.value == "true"))
				{
					rowHeight = 0;
					return true;
				}
				// Row height
				if (XlsxBaseAttr.IsValid(rowSel.ht))
				{
					double.TryParse(rowSel.ht.value, NumberStyles.Float, CultureInfo.InvariantCulture, out rowHeight);
					return true;
				}
				if (worksheet.sheetFormatPr != null &&
					XlsxBaseAttr.IsValid(worksheet.sheetFormatPr.zeroHeight) &&
					(worksheet.sheetFormatPr.zeroHeight.value == "1" || worksheet.sheetFormatPr.zeroHeight.value == "true"))
				{
					double.TryParse(worksheet.sheetFormatPr.defaultRowHeight.value, NumberStyles.Float, CultureInfo.InvariantCulture, out rowHeight);
					return true;
				}
			}
			return false;
		}

		// Set row height ---------------------------------------------------------
		internal bool SetRowHeight(int sy, double rowHeight)
		{
			// sy -1 sets the sheet default, and negative heights are refused only in that branch;
			// per-row values go to sheetData.SetRowHeight as given.
			if (sy == -1)
			{
				if (rowHeight < 0.0)
				{
					return false;
				}
				if (worksheet == null || worksheet.sheetFormatPr == null)
				{
					return false;
				}
				// LearnAttribute runs only when defaultRowHeight had no value before, so a new
				// attribute is registered once; an existing one just gets its value replaced.
				bool creFlg = true;
				if (worksheet.sheetFormatPr.defaultRowHeight.value != null)
				{
					creFlg = false;
				}
				// The invariant culture keeps a decimal point in the XML under any locale.
				worksheet.sheetFormatPr.defaultRowHeight.value = rowHeight.ToString(CultureInfo.InvariantCulture);
				if (creFlg)
				{
					worksheet.sheetFormatPr.LearnAttribute(
						"defaultRowHeight", null, worksheet.sheetFormatPr.defaultRowHeight, false, -1);
				}
				return true;
			}
			if (worksheet != null && worksheet.sheetData != null)
			{
				return worksheet.sheetData.SetRowHeight(sy, rowHeight);
			}
			return false;
		}

		// Get column width -------------------------------------------------------
		internal bool GetColWidth(int sx, ref double colWidth)
		{
			// sx -1 reads the sheet default width; an empty or missing value gives false with -1.
			if (sx == -1)
			{
				if (worksheet != null && worksheet.sheetFormatPr != null &&
					XlsxBaseAttr.IsValid(worksheet.sheetFormatPr.defaultColWidth) &&
					worksheet.sheetFormatPr.defaultColWidth.value != null)
				{
					if (string.IsNullOrEmpty(worksheet.sheetFormatPr.defaultColWidth.value))
					{
						colWidth = -1.0;
						return false;
					}
					double.TryParse(worksheet.sheetFormatPr.defaultColWidth.value, NumberStyles.Float, CultureInfo.InvariantCulture, out colWidth);
					return true;
				}
				colWidth = -1.0;
				return false;
			}
			if (worksheet == null)
			{
				return false;
			}
			return worksheet.GetColWidth(sx, ref colWidth);
		}

		// Set column width -------------------------------------------------------
		internal bool SetColWidth(int sx, double colWidth)
		{
			if (colWidth < 0.0)
			{
				return false;
			}
			// sx -1 sets the sheet default width with the same register-once rule as the default
			// row height; other columns go to the worksheet.
			if (sx == -1)
			{
				if (worksheet == null || worksheet.sheetFormatPr == null)
				{
					return false;
				}
				bool creFlg = true;
				if (worksheet.sheetFormatPr.defaultColWidth.value != null)
				{
					creFlg = false;
				}
				worksheet.sheetFormatPr.defaultColWidth.value = colWidth.ToString(CultureInfo.InvariantCulture);
				if (creFlg)
				{
					worksheet.sheetFormatPr.LearnAttribute(
						"defaultColWidth", null, worksheet.sheetFormatPr.defaultColWidth, false, -1);
				}
				return true;
			}
			if (worksheet == null)
			{
				return true;
			}
			return worksheet.SetColWidth(sx, colWidth);
		}

		// Get draw data count ----------------------------------------------------
		internal int GetDrawDataCount()
		{
			// Counts raw anchors under the drawing root; GetDrawCount counts loaded draw values
			// instead.
			if (xlsxDrawing == null)
			{
				return 0;
			}
			if (xlsxDrawing.wsDr == null)
			{
				return 0;
			}
			return xlsxDrawing.wsDr.GetMainChildCount();
		}

		// Create draw data -------------------------------------------------------
		internal bool CreateDrawData(XlsxDrawValue drawValue, int replaceIndex)
		{
			// Adds a picture or shape to the sheet's drawing, creating the drawing part, its
			// relationship and the worksheet reference when none exist. For a picture it reads the
			// image file, registers its content type once per book and stores it as a new media
			// part. It then adds an anchor and numbers it from maxId.
			if (drawValue == null)
			{
				return false;
			}
			if (drawValue.DrawType != XlsxDrawType.Picture &&
				drawValue.DrawType != XlsxDrawType.Shape)
			{
				return false;
			}
			if (xlsxDrawing == null)
			{
				// A sheet without a .rels part gets one first, since the drawing relationship is
				// stored there.
				if (sheetRelationships == null)
				{
					sheetRelationships = CreateRelationFile();
				}
				int drawNo = xlsxBookData.baseXlsxZip.GetNextSerial(
										"xl/drawings/drawing");
				// The target is relative to the sheet part; the zip's next free serial keeps
				// drawing part names unique.
				String dTarget = String.Format("../drawings/drawing{0}.xml", drawNo);
				// The relationship type base differs between strict and transitional packages.
				CT_Relationship re = sheetRelationships.CreateRelationship(
										"drawing", dTarget,
										xlsxBookData.isStrict ? "http://purl.oclc.org/ooxml/officeDocument/relationships/"
										: "http://schemas.openxmlformats.org/officeDocument/2006/relationships/");
				CreateDrawing(drawNo, null);
				// The worksheet's drawing element is pointed at the new relationship id only when
				// it has none.
				if (worksheet != null && worksheet.drawing == null)
				{
					worksheet.SetDrawing(re.Id.value);
				}
			}
			if (xlsxDrawing.wsDr == null)
			{
				return false;
			}
			String fileType = "";
			String fileName = "";
			XmlsEntry xmlsEntry = null;
			int rImage = -1;
			if (drawValue.DrawType == XlsxDrawType.Picture &&
				drawValue.fileName != null)
			{
				// slPos ends at the last slash or backslash and perPos at the last dot; perPos
				// stays 0 when no dot is found, and a dot at position 0 is treated the same way.
				int slPos = -1;
				int perPos = 0;
				String source = drawValue.fileName;
				int i;
				for (i = 0; i < source.Length; i++)
				{
					if (source[i] == '\\' || source[i] == '/')
					{
						slPos = i;
					}
					if (source[i] == '.')
					{
						perPos = i;
					}
				}
				if (perPos == 0)
				{	// Not match
					return false;
				}
				// The extension is lowercased, so "photo.JPG" gives ".jpg", flag 1 and stored type
				// ".jpeg"; an unlisted extension leaves the flag 0 and the call fails.
				String exName = source.Substring(perPos).ToLower();
				int contentFlag = 0;
				switch (exName)
				{
					case ".jpg":
					case ".jpeg":
					case ".jpe":
						contentFlag = 1;
						break;
					case ".gif":
						contentFlag = 2;
						break;
					case ".bmp":
					case ".dib":
						contentFlag = 4;
						break;
					case ".wmf":
						contentFlag = 8;
						break;
					case ".emf":
					case ".pct":
						contentFlag = 16;
						break;
					case ".tif":
					case ".tiff":
						contentFlag = 32;
						break;
					case ".png":
						contentFlag = 4;
						break;
				}
				switch (contentFlag)
				{
					case 1:
						fileType = ".jpeg";
						break;
					case 2:
						fileType = ".gif";
						break;
					case 4:
						fileType = ".png";
						break;
					case 8:
						fileType = ".wmf";
						break;
					case 16:
						fileType = ".emf";
						break;
					case 32:
						fileType = ".tiff";
						break;
					default:
						return false;
				}
				// validContentTypeFlags records which image defaults the book has registered, so
				// each type's Default entry is created only once.
				if ((xlsxBookData.validContentTypeFlags & contentFlag) == 0)
				{
					xlsxBookData.validContentTypeFlags |= (uint)contentFlag;

					switch (contentFlag)
					{
						case 1:
							xlsxBookData.contentTypes.CreateDefault("jpeg", "image/jpeg", false);
							break;
						case 2:
							xlsxBookData.contentTypes.CreateDefault("gif", "image/gif", false);
							break;
						case 4:
							xlsxBookData.contentTypes.CreateDefault("png", "image/png", false);
							break;
						case 8:
							xlsxBookData.contentTypes.CreateDefault("wmf", "image/x-wmf", false);
							break;
						case 16:
							xlsxBookData.contentTypes.CreateDefault("emf", "image/x-emf", false);
							break;
						case 32:
							xlsxBookData.contentTypes.CreateDefault("tiff", "image/tiff", false);
							break;
						default:
							return false;
					}
				}
				// fileName keeps only the part after the last separator; it becomes the picture's
				// descr.
				fileName = source.Substring(slPos + 1);
				// Contents load
				byte[] dt = null;
				// The whole file is read into memory; an empty file fails the call.
				using (System.IO.FileStream fr = new System.IO.FileStream(drawValue.fileName,
					System.IO.FileMode.Open, System.IO.FileAccess.Read))
				{
					if (fr.Length == 0)
					{
						return false;
					}
					dt = new byte[fr.Length];
					fr.Read(dt, 0, (int)fr.Length);
				}
				// Image number create
				int seqNumber = xlsxBookData.baseXlsxZip.GetNextSerial("xl/media/image");
				// Serial 3 with type .png gives xl/media/image3.png; rImage keeps the serial for
				// the relative target built later.
				String imagePath = String.Format("{0}{1}{2}", "xl/media/image", seqNumber, fileType);
				xmlsEntry = xlsxBookData.AppendEntry(imagePath, dt, dt != null ? (uint)dt.Length : 0);
				rImage = seqNumber;
			}

			CT_twoCellAnchor twoTop = xlsxDrawing.wsDr.CreateTwoCellAnchor(
							"xdr:twoCellAnchor", "oneCell", drawValue);

			if (twoTop == null)
			{
				return false;
			}
			DrawParam drawParam = new DrawParam((XlsxBaseDrw)twoTop.GetFirstChild());
			// maxId is raised before use and kept at least 2; the default name uses maxId minus 1,
			// so the first object in a fresh drawing gets id 2 and number 1.
			xlsxDrawing.maxId++;
			if (xlsxDrawing.maxId < 2)
			{
				xlsxDrawing.maxId = 2;
			}

			if (drawValue.DrawType == XlsxDrawType.Picture)
			{
				drawParam.pic.nvPicPr.cNvPr.id.value = xlsxDrawing.maxId.ToString();
				drawParam.pic.nvPicPr.cNvPr.name.value = !String.IsNullOrEmpty(drawValue.name)
									? drawValue.name : String.Format("図 {0}", xlsxDrawing.maxId - 1);
				drawParam.pic.nvPicPr.cNvPr.descr.value = fileName;
				// target create
				if (xlsxDrawing.drawingRelationships == null)
				{
					// The drawing gets its own .rels part on first use; the image relationship
					// there links the blip's r:embed to the media entry.
					xlsxDrawing.drawingRelationships = xlsxDrawing.CreateRelationFile();
				}
				String imageTarget = String.Format("../media/image{0}{1}", rImage, fileType);
				CT_Relationship re = xlsxDrawing.drawingRelationships.CreateRelationship(
											"image", imageTarget);
				re.xmlsEntry = xmlsEntry;
				drawParam.pic.blipFill.blip.r_embed.value = re.Id.value;
				// Strict packages get the strict relationship type and namespace on the blip.
				if (xlsxBookData.isStrict)
				{
					re.Type.value = String.Format("{0}{1}", "http://purl.oclc.org/ooxml/officeDocument/relationships/", "image");
					drawParam.pic.blipFill.blip.m_xmlns_r.value = "http://purl.oclc.org/ooxml/officeDocument/relationships";
				}

				twoTop.SetModify();
				// LoadDrawTableSingle adds the new anchor to drawValueList, so GetDrawCount and
				// GetDrawValue see it at once.
				xlsxDrawing.LoadDrawTableSingle(twoTop);

				return true;
			}
			// Shape: Id need change
			drawParam.sp.nvSpPr.cNvPr.id.value = xlsxDrawing.maxId.ToString();
			drawParam.sp.nvSpPr.cNvPr.name.value = String.Format("図形 {0}", xlsxDrawing.maxId - 1);

			twoTop.SetModify();
			xlsxDrawing.LoadDrawTableSingle(twoTop);
			return true;
		}

		// Get printerSettingsBin -------------------------------------------------
		internal bool GetPrinterSettingsBin(ref XlsxPrinterSettingsBin printerSettingsBin)
		{
			// Fills printerSettingsBin from the part named by pageSetup's r:id, after resetting
			// size and data. The data field receives the entry's own array, not a copy.
			if (printerSettingsBin == null)
			{
				return false;
			}
			if (worksheet.pageSetup == null)
			{
				return false;
			}
			printerSettingsBin.size = 0;
			printerSettingsBin.data = null;
			if (!XlsxBaseAttr.IsValid(worksheet.pageSetup.r_id))
			{
				return false;
			}
			int saveIndex = -1;
			CT_Relationship rels = sheetRelationships.SelectId(
						worksheet.pageSetup.r_id.value, ref saveIndex);
			if (rels == null)
			{	// Not found
				return false;
			}
			XmlsEntry xmlsEntry = xlsxBookData.SearchEntry(null, 
									XlsxShared.RootPathConvert(rels.Target.value,false));
			if (xmlsEntry == null)
			{	// Not found
				return false;
			}
			printerSettingsBin.data = xmlsEntry.fileData;
			printerSettingsBin.size = xmlsEntry.fileDataSize;
			return true;
		}

		// Set printerSettingsBin -------------------------------------------------
		internal bool SetPrinterSettingsBin(XlsxPrinterSettingsBin printerSettingsBin)
		{
			if (printerSettingsBin == null)
			{
				return false;
			}
			// When no pageSetup exists, SetPageSetup is called with all -1 values before the r:id
			// is read.
			if (worksheet.pageSetup == null)
			{
				worksheet.SetPageSetup(-1, -1, -1, -1);
			}
			// A non-empty r:id means the part exists: its bytes are replaced with a copy of size
			// bytes from data. Otherwise a new part and relationship are created, plus a bin
			// content type default once per book.
			if (worksheet.pageSetup.r_id.value.Length > 0)
			{	// Changed
				int saveIndex = -1;
				CT_Relationship rels = sheetRelationships.SelectId(
							worksheet.pageSetup.r_id.value, ref saveIndex);
				if (rels == null)
				{	// Not found
					return false;
				}
				XmlsEntry xmlsEntry = xlsxBookData.SearchEntry(null, 
										XlsxShared.RootPathConvert(rels.Target.value, false));
				if (xmlsEntry == null)
				{	// Not found
					return false;
				}
				xmlsEntry.fileData = null;
				xmlsEntry.fileDataSize = (uint)printerSettingsBin.size;
				xmlsEntry.fileData = new byte[xmlsEntry.fileDataSize];
				Array.Copy(printerSettingsBin.data, xmlsEntry.fileData, (int)xmlsEntry.fileDataSize);

				return true;
			}

			// Create newly
			int seqNumber = xlsxBookData.baseXlsxZip.GetNextSerial(
									"xl/printerSettings/printerSettings");
			if (sheetRelationships == null)
			{
				sheetRelationships = CreateRelationFile();
			}
			String binTarget = String.Format("../printerSettings/printerSettings{0}.bin", seqNumber);
			CT_Relationship rels2 = sheetRelationships.CreateRelationship("printerSettings", binTarget);
			worksheet.pageSetup.r_id.value = rels2.Id.value;
			xlsxBookData.AppendEntry(XlsxShared.RootPathConvert(binTarget, false),
									printerSettingsBin.data, printerSettingsBin.size);
			// Bit 0x4000 of validContentTypeFlags records that the bin default was registered;
			// when 0x8000 is also set, 0x8000 is cleared and CreateDefault is called again with
			// true.
			if ((xlsxBookData.validContentTypeFlags & 0x4000) == 0)
			{	// Not matched
				xlsxBookData.validContentTypeFlags |= 0x4000;
				xlsxBookData.contentTypes.CreateDefault("bin", XlsxInitial.printerSettings, false);
			}
			if ((xlsxBookData.validContentTypeFlags & 0x4000) != 0 &&
				(xlsxBookData.validContentTypeFlags & 0x8000) != 0)
			{	// Not matched
				xlsxBookData.validContentTypeFlags &= ~0x8000U;
				xlsxBookData.contentTypes.CreateDefault("bin", XlsxInitial.printerSettings, true);
			}
			return true;
		}

		// Create a relation file -------------------------------------------------
		internal CT_Relationships CreateRelationFile()
		{
			// Adds an empty .rels entry next to the sheet part from the initial template and
			// stores it in relsXmlsEntry. It returns the parsed list marked modified; the caller
			// assigns it to sheetRelationships.
			InternalFileName ifn = new InternalFileName(xmlsEntry.fullName);
			String relationshipsFilePath = ifn.GetRelationsipsFileName();
			relsXmlsEntry = xlsxBookData.AppendEntry(relationshipsFilePath, (String)null,
									XlsxInitial.Relationships);
			CT_Relationships rels = new CT_Relationships(relsXmlsEntry.xlsxXml.reader, null);
			rels.SetModify();
			return rels;
		}

		// Get shared formula --------------------------------------------
		internal String GetSharedFormulaString(int sx, int sy)
		{
			// Returns the formula of the cell at (sx,sy) expanded from its shared base. The result
			// is an empty string when the position is negative or the cell does not exist, has no
			// shared formula, or is itself the base.
			if (sx < 0 || sy < 0)
			{
				return "";
			}
			int tx = sx;
			int ty = sy;
			bool checkFlg = start(sx, sy);
			int maxSharedId = worksheet.sheetData.maxSharedIndex;
			char[] sharedCheckList = new char[maxSharedId + 1];

			while (checkFlg)
			{
				CT_row rowClass = null;
				CT_c cellClass = null;
				checkFlg = next(ref sx, ref sy, ref rowClass, ref cellClass);
				// The iterator yields the first existing cell at or after the position; anything
				// but the exact cell ends the search.
				if (!checkFlg || sx != tx || sy != ty)
				{
					break;
				}
				CT_c cell = new CT_c();
				cell.Copy(cellClass);
				if (cellClass.f != null
					&& cellClass.f.internalsi >= 0
					&& cellClass.f.internalsi <= maxSharedId)
				{
					if (cellClass.f.rsx >= 0)
					{
						sharedCheckList[cellClass.f.internalsi] = (char)1; // Base cell addr add
					}
					if (sharedCheckList[cellClass.f.internalsi] != 1)   // Apply pending +x+y
					{
						CT_c baseCell = xlsxBookData.GetSharedFomulaBase(
											worksheet.ownSheetIndex, cellClass.f.internalsi);
						ExpandSharedFormula(cell, baseCell, false);
						return cell.f.nodeValue;
					}
				}
			}
			return "";
		}

		// Get expand shared formula --------------------------------------------
		internal bool ExpandSharedFormula(CT_c expandCell, CT_c baseCell, bool absoluteChange)
		{
			// Rewrites expandCell's formula as a stand-alone copy of the base's text, shifted by
			// the distance between the two cells; the base must carry its range (rsx >= 0). si, t
			// and ref are blanked, and created first when missing. A base at (2,1) and a cell at
			// (2,4) shift references by 0 columns and 3 rows.
			if (baseCell == null || baseCell.f == null || baseCell.f.rsx < 0)
			{
				return false;
			}
			// Cell flash
			if (XlsxBaseAttr.IsValid(expandCell.f.si) == false)
			{
				expandCell.f.si = new XlsxBaseAttr();
			}
			expandCell.f.si.value = "";
			if (XlsxBaseAttr.IsValid(expandCell.f.t) == false)
			{
				expandCell.f.t = new XlsxBaseAttr();
			}
			expandCell.f.t.value = "";
			if (XlsxBaseAttr.IsValid(expandCell.f.reference) == false)
			{
				expandCell.f.reference = new XlsxBaseAttr();
			}
			expandCell.f.reference.value = "";
			expandCell.f.SetSharedRef();
			int sx = expandCell.rx - baseCell.rx;
			int sy = expandCell.ry - baseCell.ry;

			expandCell.f.nodeValue = baseCell.f.nodeValue;
			// The order is parse, shift, write the text back with FlashString, then parse the new
			// text again.
			expandCell.f.LoadCtrlString();
			expandCell.f.ChangeCtrlAddress(worksheet.ownSheetIndex, 0, 0, 0, 0,
											sx, sy, absoluteChange, false);
			expandCell.f.FlashString();
			expandCell.f.LoadCtrlString();
			return true;
		}

		// Copy relation file -----------------------------------------------------
		internal bool CopyRelationFile(XlsxSheetData sourceSheetData)
		{
			// Assume that an unconditional combination
			sheetRelationships = CreateRelationFile();

			// Builds a fresh .rels part for this sheet, replacing any existing list, and copies
			// each relationship of sourceSheetData. The drawing is duplicated under a new serial
			// with its own relationships, pivot tables are dropped and external targets are
			// imported unchanged. Other local parts are copied under new names with their content
			// type overrides.
			XlsxBookData book = xlsxBookData;
			CT_Relationships re = sourceSheetData.sheetRelationships;
			int childCount = re.GetMainChildCount();

			for (int i = 0; i < childCount; i++)
			{
				CT_Relationship tmpRe = (CT_Relationship)re.mainNodeList[i];
				uint flags = 0;
				XlsxRelationType validType = book.GetRelationType(tmpRe.Type.value, ref flags);
				switch (validType)
				{
					case XlsxRelationType.Drawing:
						if (sourceSheetData.xlsxDrawing != null)
						{
							// ChangeTargetFileName swaps the serial in the source target, giving
							// the new drawing part's relative path.
							int drawNo = book.baseXlsxZip.GetNextSerial("xl/drawings/drawing");
							String dTarget = XlsxShared.ChangeTargetFileName(tmpRe.Target.value, drawNo);
							CT_Relationship tre = sheetRelationships.Import(tmpRe, dTarget);
							CreateDrawing(drawNo, sourceSheetData.xlsxDrawing.xmlsEntry);
							// maxId is carried over so new objects number after the copied ones,
							// and the source drawing XML is copied into the new entry.
							worksheet.xlsxSheetData.xlsxDrawing.maxId = sourceSheetData.xlsxDrawing.maxId;
							sourceSheetData.xlsxDrawing.xmlsEntry.xlsxXml.CopyTo(ref xlsxDrawing.xmlsEntry.xlsxXml);
							// The worksheet's drawing r:id is redirected to the imported
							// relationship only when it already holds a value.
							if (worksheet.drawing.r_id.value != null)
							{
								worksheet.drawing.r_id.value = tre.Id.value;
							}
							if (sourceSheetData.xlsxDrawing.drawingRelationships != null)
							{
								xlsxDrawing.CopyRelationFile(
									sourceSheetData.xlsxDrawing,
									sourceSheetData.worksheet.ownSheetIndex,
									worksheet.ownSheetIndex);
								sourceSheetData.xlsxDrawing.relsXmlsEntry.xlsxXml.CopyTo(ref xlsxDrawing.relsXmlsEntry.xlsxXml);
							}
							xlsxDrawing.LoadDrawTableAll();
						}
						break;
					case XlsxRelationType.PivotTable:
						// Pivot tables are not copied
						break;
					default:
						{
							if (XlsxBaseAttr.IsValid(tmpRe.TargetMode) &&
								tmpRe.TargetMode.value != null &&
								string.Compare(tmpRe.TargetMode.value, "External") == 0)
							{
								sheetRelationships.Import(tmpRe, null);	// Be as is
							}
							else
							{
								XmlsEntry ce = book.SearchEntry(null, XlsxShared.RootPathConvert(tmpRe.Target.value, false));
								if (ce != null)
								{
									// The serial comes from the target with its number stripped
									// (ChangeTargetFileName with -1), so the copy takes the next
									// free name in the same series.
									int seqNumber = book.baseXlsxZip.GetNextSerial(
											XlsxShared.RootPathConvert(
												XlsxShared.ChangeTargetFileName(tmpRe.Target.value, -1), false));
									String chgTarget = XlsxShared.ChangeTargetFileName(tmpRe.Target.value, seqNumber);
									CT_Relationship tre = sheetRelationships.Import(tmpRe, chgTarget);
									XmlsEntry copyEntry = book.CopyEntry(
															XlsxShared.RootPathConvert(chgTarget, false), ce);
									tre.xmlsEntry = copyEntry;
									switch (validType)
									{
										case XlsxRelationType.Table:
											book.contentTypes.CreateOverrideOfficedocument(
												XlsxShared.RootPathConvert(copyEntry.fullName, true),
												".spreadsheetml.table+xml");
											// A copied table gets a new book-wide id, and both its
											// name and display name become the old display name,
											// "_", the id and "_1"; Sales with id 4 becomes
											// Sales_4_1.
											int newTableIdNo = book.GetNextTableIdNo();
											{
												System.Xml.XmlReaderSettings reset = new System.Xml.XmlReaderSettings();
												reset.IgnoreComments = true;
												reset.IgnoreProcessingInstructions = true;
												copyEntry.xlsxXml.reader = System.Xml.XmlReader.Create(
													new System.IO.MemoryStream(copyEntry.fileData), reset);
												copyEntry.xlsxXml.Attach();
												copyEntry.xlsxXml.namespaceURI = copyEntry.xlsxXml.reader.NamespaceURI;
												CT_table copyTable = new CT_table(copyEntry.xlsxXml.reader, null);
												copyTable.id.value = newTableIdNo.ToString();
												copyTable.displayName.value =
												copyTable.name.value =
												String.Format("{0}_{1}_1", copyTable.displayName.value, newTableIdNo);
												copyTable.SetElementData(copyEntry, copyEntry.xlsxXml, copyEntry.xlsxXml.namespaceURI);
												copyTable = null;
											}
											break;
										case XlsxRelationType.Comments:
											book.contentTypes.CreateOverrideOfficedocument(
												XlsxShared.RootPathConvert(copyEntry.fullName, true),
												".spreadsheetml.comments+xml");
											break;
										case XlsxRelationType.CtrlProp:
											book.contentTypes.CreateOverrideOfficedocument(
												XlsxShared.RootPathConvert(copyEntry.fullName, true),
												".controlproperties+xml");
											break;
										case XlsxRelationType.VmlDrawing:
											{
												CT_xml vdrawing = new CT_xml(copyEntry.xlsxXml.reader, null);
												// VML ids are renumbered only when the book already
												// records a VML data number or shape id.
												if (xlsxBookData.maxVmlDataNo != 0 || xlsxBookData.maxVmlId != 0)
												{
													// Create a new node
													SetNewVmlData(vdrawing, book.maxVmlDataNo, book.maxVmlId);
												}
												vdrawing.SetElementData(copyEntry, copyEntry.xlsxXml, copyEntry.xlsxXml.namespaceURI);
												vdrawing = null;
											}
											break;
									}
								}
							}
						}
						break;
				}
			}
			return true;
		}

		// Create drawing ---------------------------------------------------------
		internal bool CreateDrawing(int Id, XmlsEntry entry)
		{
			// Creates a drawing part at xl/drawings/drawing{Id}.xml with its content type
			// override. The drawing root is parsed from entry when one is given, otherwise from
			// the new part's template. The new entry's XML is only the template; CopyRelationFile
			// copies source XML into it afterwards.
			xlsxDrawing = new XlsxDrawing();

			xlsxDrawing.xlsxBookData = xlsxBookData;
			xlsxDrawing.relsXmlsEntry = null;
			string seName = String.Format("/xl/drawings/drawing{0}.xml", Id);
			// Contents entry assume that an unconditional combination
			xlsxBookData.contentTypes.CreateOverrideOfficedocument(seName,
									".drawing+xml");
			// The override name has a leading slash, which Substring(1) drops for the zip entry
			// name.
			xlsxDrawing.xmlsEntry = xlsxBookData.AppendEntry(seName.Substring(1),
										(String)null, !xlsxBookData.isStrict ?
										XlsxInitial.drawing : XlsxInitial.drawing_S);
			xlsxDrawing.xmlsEntry.xlsxXml.isStrict = xlsxBookData.isStrict;
			if (entry != null)
			{	// Param have source
				xlsxDrawing.wsDr = new CT_wsDr(entry.xlsxXml.reader, null);
			}
			else
			{
				xlsxDrawing.wsDr = new CT_wsDr(xlsxDrawing.xmlsEntry.xlsxXml.reader, null);
			}

			// Shape ids are renumbered past the book's largest id when one is recorded.
			if (xlsxBookData.maxShapeId != 0)
			{
				SetNewDrawingId(xlsxDrawing.wsDr, xlsxBookData.maxShapeId);
			}
			xlsxDrawing.wsDr.SetModify();
			return true;
		}

		// Get merge cell count ---------------------------------------------------
		internal int GetMergeCellCount()
		{
			if (worksheet == null || worksheet.mergeCells == null)
			{
				return 0;
			}
			return worksheet.mergeCells.GetMainChildCount();
		}

		// Get row breaks count ---------------------------------------------------
		internal int GetRowBreaksCount()
		{
			if (worksheet == null || worksheet.rowBreaks == null)
			{
				return 0;
			}
			return worksheet.rowBreaks.GetMainChildCount();
		}

		// Get column breaks count ------------------------------------------------
		internal int GetColBreaksCount()
		{
			if (worksheet == null || worksheet.colBreaks == null)
			{
				return 0;
			}
			return worksheet.colBreaks.GetMainChildCount();
		}

		// Get draw count ---------------------------------------------------------
		internal int GetDrawCount()
		{
			if (xlsxDrawing == null || xlsxDrawing.wsDr == null)
			{
				return 0;
			}
			// Counts loaded draw values, not raw anchors; 0 without a parsed drawing root.
			return xlsxDrawing.drawValueList.Count;
		}

		// Get column count -------------------------------------------------------
		internal int GetColCount()
		{
			if (worksheet == null || worksheet.cols == null)
			{
				return 0;
			}
			return worksheet.cols.GetMainChildCount();
		}

		// Get row count ------------------------------------------------------
		internal int GetRowCount()
		{
			if (worksheet == null || worksheet.sheetData == null)
			{
				return 0;
			}
			return worksheet.sheetData.GetMainChildCount();
		}

		// Get private class ------------------------------------------------------
		internal CT_col GetCol(int index)
		{
			// GetCol and GetRow index the raw child lists directly; GetColCount and GetRowCount
			// give the valid range.
			return (CT_col)worksheet.cols.mainNodeList[index];
		}

		internal CT_row GetRow(int index)
		{
			return (CT_row)worksheet.sheetData.mainNodeList[index];
		}

		// Get draw value ---------------------------------------------------------
		internal XlsxDrawValue GetDrawValue(int index)
		{
			if (index < 0 || index >= GetDrawCount())
			{
				return null;
			}
			return xlsxDrawing.drawValueList[index];
		}

		// Get merge cell ---------------------------------------------------------
		internal bool GetMergeCell(int index, ref int sx, ref int sy, ref int ex, ref int ey)
		{
			int cnt = GetMergeCellCount();
			if (index < 0 || index >= cnt)
			{
				return false;
			}
			// The corners come from the parsed ref; an entry without a valid ref returns false and
			// leaves the outputs unchanged.
			CT_mergeCell cell = (CT_mergeCell)worksheet.mergeCells.mainNodeList[index];
			if (cell != null && XlsxBaseAttr.IsValid(cell.reference))
			{
				sx = cell.rsx; sy = cell.rsy; ex = cell.rex; ey = cell.rey;
				return true;
			}
			return false;
		}

		// Get column break -------------------------------------------------------
		internal bool GetColBreak(int index, ref int sx)
		{
			int cnt = GetColBreaksCount();
			if (index < 0 || index >= cnt)
			{
				return false;
			}
			CT_brk b = (CT_brk)worksheet.colBreaks.mainNodeList[index];
			if (b != null && XlsxBaseAttr.IsValid(b.id))
			{
				// internalId holds the parsed break position; outputs are left untouched on
				// failure.
				sx = b.internalId;
				return true;
			}
			return false;
		}

		// Get row break ----------------------------------------------------------
		internal bool GetRowBreak(int index, ref int sy)
		{
			int cnt = GetRowBreaksCount();
			if (index < 0 || index >= cnt)
			{
				return false;
			}
			CT_brk b = (CT_brk)worksheet.rowBreaks.mainNodeList[index];
			if (b != null && XlsxBaseAttr.IsValid(b.id))
			{
				sy = b.internalId;
				return true;
			}
			return false;
		}

		// Get locale sheet id --------------------------------------------------
		internal int GetLocalSheetId()
		{
			// Position of this object in the book's sheet list, compared by reference; -1 when
			// absent.
			int cnt = xlsxBookData.sheetDataList.Count;
			for (int i = 0; i < cnt; i++)
			{
				if (this == xlsxBookData.sheetDataList[i])
				{
					return i;
				}
			}
			return -1;
		}

		// Get data vlidation count -----------------------------------------------
		internal int GetDataValidationCount()
		{
			if (worksheet == null || worksheet.dataValidations == null)
			{
				return 0;
			}
			return worksheet.dataValidations.mainNodeList.Count;
		}

		// Get data validation -----------------------------------------------------
		internal CT_dataValidation GetDataValidation(int index)
		{
			if (worksheet == null || worksheet.dataValidations == null)
			{
				return null;
			}
			int cnt = worksheet.dataValidations.mainNodeList.Count;
			if (index < 0 || index >= cnt)
			{
				return null;
			}
			return (CT_dataValidation)worksheet.dataValidations.mainNodeList[index];
		}

		// Get conditional format count -------------------------------------------
		internal int GetConditionalFormattingCount()
		{
			if (worksheet == null)
			{
				return 0;
			}
			// Counts the worksheet's main node list, whose entries GetConditionalFormatting casts
			// to CT_conditionalFormatting.
			return worksheet.mainNodeList.Count;
		}

		// Get conditional format ------------------------------------------------
		internal CT_conditionalFormatting GetConditionalFormatting(int index)
		{
			if (worksheet == null)
			{
				return null;
			}
			int cnt = worksheet.mainNodeList.Count;
			if (index < 0 || index >= cnt)
			{
				return null;
			}
			return (CT_conditionalFormatting)worksheet.mainNodeList[index];
		}

		// Get hyperlink count ----------------------------------------------------
		internal int GetHyperlinkCount()
		{
			if (worksheet == null || worksheet.hyperlinks == null)
			{
				return 0;
			}
			return worksheet.hyperlinks.mainNodeList.Count;
		}

		// Get hyperlink ----------------------------------------------------------
		internal CT_hyperlink GetHyperlink(int index)
		{
			if (worksheet == null || worksheet.hyperlinks == null)
			{
				return null;
			}
			int cnt = worksheet.hyperlinks.mainNodeList.Count;
			if (index < 0 || index >= cnt)
			{
				return null;
			}
			return (CT_hyperlink)worksheet.hyperlinks.mainNodeList[index];
		}

		// Set header footer mode -------------------------------------------------
		internal bool SetHeaderFooterMode(int mode)
		{
			return worksheet.SetHeaderFooterMode(mode);
		}

		// Set header footer ------------------------------------------------------
		internal bool SetHeaderFooter(String newSheetName, bool isFooterMode, int mode)
		{
			return worksheet.SetHeaderFooter(newSheetName, isFooterMode, mode);
		}

		// Get header string ------------------------------------------------------
		internal String GetHeaderString(int mode)
		{
			if (worksheet.headerFooter == null)
			{
				return "";
			}
			CT_headerFooter headerFooter = worksheet.headerFooter;
			String val = "";
			// Modes 0, 1 and 2 pick the odd, even and first-page header; any other mode, or a
			// missing node or text, gives an empty string.
			switch (mode)
			{
				case 0: // odd mode
					val = headerFooter.oddHeader != null &&
						headerFooter.oddHeader.nodeValue != null ?
						headerFooter.oddHeader.nodeValue : "";
					break;
				case 1: // even mode
					val = headerFooter.evenHeader != null &&
						headerFooter.evenHeader.nodeValue != null ?
						headerFooter.evenHeader.nodeValue : "";
					break;
				case 2: // first mode
					val = headerFooter.firstHeader != null &&
						headerFooter.firstHeader.nodeValue != null ?
						headerFooter.firstHeader.nodeValue : "";
					break;
			}
			return val;
		}

		// Get footer string ------------------------------------------------------
		internal String GetFooterString(int mode)
		{
			if (worksheet.headerFooter == null)
			{
				return "";
			}
			CT_headerFooter headerFooter = worksheet.headerFooter;
			String val = "";
			// Same mode mapping as GetHeaderString, applied to footers.
			switch (mode)
			{
				case 0: // odd mode
					val = headerFooter.oddFooter != null &&
						headerFooter.oddFooter.nodeValue != null ?
						headerFooter.oddFooter.nodeValue : "";
					break;
				case 1: // even mode
					val = headerFooter.evenFooter != null &&
						headerFooter.evenFooter.nodeValue != null ?
						headerFooter.evenFooter.nodeValue : "";
					break;
				case 2: // first mode
					val = headerFooter.firstFooter != null &&
						headerFooter.firstFooter.nodeValue != null ?
						headerFooter.firstFooter.nodeValue : "";
					break;
			}
			return val;
		}

		// Set sheet name ----------------------------------------------
		internal bool SetSheetName(String newSheetName)
		{
			// The book performs the rename, looking the sheet up by its current name.
			return xlsxBookData.RenameSheet(name, newSheetName);
		}

		// Get sheet name -----------------------------------------------
		internal String GetSheetName()
		{
			return name;
		}

		// Get tab selected ----------------------------------------------
		internal bool GetTabSelected()
		{
			if (worksheet.sheetViews == null)
			{
				return false;
			}
			if (worksheet.sheetViews.GetMainChildCount() < 1)
			{
				return false;
			}
			// Only the first sheet view is read; "1" or "true" counts as selected.
			CT_sheetView tmp = (CT_sheetView)worksheet.sheetViews.GetFirstChild();
			int iVal = 0;
			if (XlsxBaseAttr.IsValid(tmp.tabSelected))
			{
				iVal = (tmp.tabSelected.value == "1" || tmp.tabSelected.value == "true") ? 1 : 0;
			}
			if (iVal == 1)
			{
				return true;
			}
			return false;
		}

		// Set tab selected ----------------------------------------------
		internal bool SetTabSelected(bool isTabSelect)
		{
			if (worksheet.sheetViews == null)
			{
				return false;
			}
			if (worksheet.sheetViews.GetMainChildCount() < 1)
			{
				return false;
			}
			CT_sheetView tmp = (CT_sheetView)worksheet.sheetViews.GetFirstChild();
			int iVal = 0;
			if (XlsxBaseAttr.IsValid(tmp.tabSelected))
			{
				iVal = (tmp.tabSelected.value == "1" || tmp.tabSelected.value == "true") ? 1 : 0;
			}
			// Nothing is written when the state already matches; otherwise the attribute becomes
			// "1" or the empty string and the view is marked modified.
			if ((iVal == 0 && isTabSelect == false) ||
				(iVal == 1 && isTabSelect == true))
			{
				return true;
			}
			if (tmp.tabSelected == null)
			{
				tmp.tabSelected = new XlsxBaseAttr();
			}
			tmp.tabSelected.value = isTabSelect ? "1" : "";
			tmp.LearnAttribute("tabSelected", null, tmp.tabSelected, true, -1);
			tmp.SetModify();
			return true;
		}

		// Get show zeros ----------------------------------------------
		internal bool GetShowZeros()
		{
			if (worksheet.sheetViews == null)
			{
				return true;
			}
			if (worksheet.sheetViews.GetMainChildCount() < 1)
			{
				return true;
			}
			CT_sheetView tmp = (CT_sheetView)worksheet.sheetViews.GetFirstChild();
			// A missing showZeros means zeros are shown; otherwise the value is parsed as an
			// integer, and 0 or text that does not parse gives false.
			if(XlsxBaseAttr.IsValid(tmp.showZeros)==false)
			{
				return true;
			}
			int val;
			int.TryParse(tmp.showZeros.value, out val);
			if (val == 0)
			{
				return false;
			}
			return true;
		}
		// Set zoom ----------------------------------------------
		internal bool SetZoom(int scale)
		{
			// Accepts 10 to 400 percent; 100 is written as an empty value, and zoomScaleNormal
			// always mirrors zoomScale.
			if (scale < 10 || scale > 400)
			{
				return false;
			}
			if (worksheet.sheetViews == null)
			{
				return false;
			}
			if (worksheet.sheetViews.GetMainChildCount() < 1)
			{
				return false;
			}
			CT_sheetView tmp = (CT_sheetView)worksheet.sheetViews.GetFirstChild();
			if (tmp.zoomScale == null)
			{
				tmp.zoomScale = new XlsxBaseAttr();
			}
			tmp.zoomScale.value = scale == 100 ? "" : scale.ToString();
			{	// zoom scale normal
				if (tmp.zoomScaleNormal == null)
				{
					tmp.zoomScaleNormal = new XlsxBaseAttr();
				}
				tmp.zoomScaleNormal.value = tmp.zoomScale.value;
			}

			tmp.LearnAttribute("zoomScale", null, tmp.zoomScale, true, -1);
			tmp.LearnAttribute("zoomScaleNormal", null, tmp.zoomScaleNormal, true, -1);
			tmp.SetModify();

			return true;
		}

		// Set show grid lines ------------------------------------------------
		internal bool SetShowGridLines(bool isShow)
		{
			if (worksheet.sheetViews == null)
			{
				return false;
			}
			if (worksheet.sheetViews.GetMainChildCount() < 1)
			{
				return false;
			}
			CT_sheetView tmp = (CT_sheetView)worksheet.sheetViews.GetFirstChild();
			if (tmp.showGridLines == null)
			{
				tmp.showGridLines = new XlsxBaseAttr();
			}
			// Showing is stored as an empty value and hiding as "0".
			tmp.showGridLines.value = isShow ? "" : "0";
			tmp.LearnAttribute("showGridLines", null, tmp.showGridLines, true, -1);
			tmp.SetModify();
			return true;
		}

		// Move shared formula base to near cell --------------------------------
		internal bool MoveSharedFormulaBase(CT_c orgCell, int sx, int sy, int ex, int ey)
		{
			// Hands the shared-formula base role from orgCell to another cell of its group. This
			// happens when orgCell is inside the area (sx,sy)-(ex,ey) and the group's range
			// reaches past that area. Returns true once a new base is set.
			if (orgCell.IsSharedFormulaBase() == false)
			{
				return false;
			}
			if (orgCell.rx < sx || orgCell.ry < sy)
			{
				return false;
			}
			if (orgCell.f.rex <= ex && orgCell.f.rey <= ey)
			{
				return false;
			}
			// A single-cell area searches the base's own row from the range's first column.
			// Otherwise the search starts right of the area when the range extends past ex, else
			// below the area from the range's first column.
			if (sx == ex && sy == ey)
			{	// Horizontal bump
				sx = orgCell.f.rsx;
				sy = orgCell.ry;
			}
			else
			{
				if (orgCell.f.rex > ex)
				{
					// Horizontal
					sx = ex + 1;
					sy = orgCell.f.rsy;
				}
				else
				{	// Orthogonal
					sx = orgCell.f.rsx;
					sy = ey + 1;
				}
			}
			// The scan ends at the range's far corner; ey now holds rey, which the ref start below
			// tests.
			ex = orgCell.f.rex;
			ey = orgCell.f.rey;
			CT_row rowClass = (CT_row)orgCell.parent;
			int tekRy = rowClass.ry;
			for (int iy = sy; iy <= ey; iy++)
			{
				if (tekRy != iy)
				{
					rowClass = SelectRow(iy, false);
				}
				if (rowClass != null)
				{
					tekRy = rowClass.ry;
					for (int ix = sx; ix <= ex; ix++)
					{
						if (ix != orgCell.rx || iy != orgCell.ry)
						{
							CT_c tCell = rowClass.SelectCell(ix, false);
							if (tCell != null && tCell.f != null &&
								XlsxBaseAttr.IsValid(tCell.f.t) &&
								XlsxBaseAttr.IsValid(tCell.f.si) &&
								string.Compare(tCell.f.t.value, "shared") == 0 &&
								string.Compare(tCell.f.si.value, orgCell.f.si.value) == 0)
							{
								// Rebuild Shared base address
								if (XlsxBaseAttr.IsValid(tCell.f.reference) == false)
								{
									tCell.f.reference = new XlsxBaseAttr();
								}
								// The new range starts at the found cell's column when it is on
								// the range's last row, else at the range's first column, and
								// keeps the old end. With base (1,1), range column 1 rows 1 to 9
								// and the area on the base, cell (1,2) takes (1,2) to (1,9), and
								// its formula shifts by 0 columns and 1 row.
								tCell.f.reference.value = XlsxShared.SetRefAddress(
										iy == ey ? ix : orgCell.f.rsx, iy,
										orgCell.f.rex, orgCell.f.rey);
								tCell.f.LearnAttribute("ref", null, tCell.f.reference, false, 1);

								tCell.f.nodeValue = orgCell.f.nodeValue;
								tCell.f.LoadCtrlString();
								tCell.f.ChangeCtrlAddress(worksheet.ownSheetIndex, 0, 0, 0, 0,
											ix - orgCell.rx, iy - orgCell.ry, false, false);
								tCell.f.FlashString();
								tCell.f.LoadCtrlString();

								tCell.f.SetSharedRef();
								// In streaming read mode the changed cell is saved back into the
								// row's current cell info, as ChangeXfno does.
								if (((CT_sheetData)rowClass.parent).streamMode == StreamMode.Read)
								{
									tCell.Save(ref rowClass.currentCellInfo);
								}
								return true;
							}
						}
					}
				}
			}
			return false;
		}
		#region //// Private function /////////////////////////////////////////////

		// Select row -------------------------------------------------------------
		private CT_row SelectRow(int sy, bool create)
		{
			return worksheet.sheetData.SelectRow(sy, create);
		}

		// Create row -------------------------------------------------------------
		private CT_row CreateRow(int sy)
		{
			return worksheet.sheetData.CreateRow(sy, null);
		}

		// Select column ------------------------------------------------------
		internal CT_col SelectColumn(int rx)
		{
			return worksheet.SelectColumn(rx);
		}

		// Create column ------------------------------------------------------
		internal CT_col CreateColumn(ColumnKey columnKey)
		{
			return worksheet.CreateColumn(columnKey);
		}
		#endregion


		#region //// Internal support function ////////////////////////////////////
		// Merge cell check control -----------------------------------------------
		internal bool MergeCellAreaCheckMode
		{
			// Setter only; BlockPaste and SetMergeCell read the field.
			set
			{
				mergeCellAreaCheckMode = value;
			}
		}

		// Specified merge cell ---------------------------------------------------
		internal bool SetMergeCell(int sx, int sy, int ex, int ey, bool deleteThisData)
		{
			return worksheet.SetMergeCell(sx, sy, ex, ey, deleteThisData, this.mergeCellAreaCheckMode);
		}

		// Adjust column break ----------------------------------------------------
		internal int SetColBreak(int sx, bool deleteThisData)
		{
			return worksheet.SetColBreak(sx, deleteThisData);
		}

		// Adjust row break -------------------------------------------------------
		internal int SetRowBreak(int sy, bool deleteThisData)
		{
			return worksheet.SetRowBreak(sy, deleteThisData);
		}

		// Write cell value -----------------------------------------------
		internal bool WriteValue(int sx, int sy, XlsxCellValue cellValue)
		{
			return worksheet.sheetData.WriteValue(sx, sy, cellValue);
		}

		internal bool WriteValue(int sx, int sy, int value, String s)
		{
			// A non-null string is written as a string value; otherwise value is written as a
			// long.
			XlsxCellValue cv = new XlsxCellValue();
			if (s != null)
			{
				cv.valueType = XlsxCellValueType.String;
				cv.s = s;
			}
			else
			{
				cv.valueType = XlsxCellValueType.Long;
				cv.lVal = value;
			}
			return worksheet.sheetData.WriteValue(sx, sy, cv);
		}

		// Remove row -------------------------------------------------------------
		internal bool RemoveRow(int sy)
		{
			return worksheet.sheetData.RemoveRow(sy);
		}

		// Remove cell ------------------------------------------------------------
		internal bool RemoveCell(int sx, int sy)
		{
			return worksheet.sheetData.RemoveCell(sx, sy);
		}

		/// <summary>
		/// Begin of searching.
		/// </summary>
		/// <param name="sx"></param>
		/// <param name="sy"></param>
		/// <returns></returns>
		internal bool start(int sx, int sy)
		{
			return worksheet.sheetData.start(sx, sy);
		}

		internal bool top()
		{
			// Same as start(0, 0).
			return worksheet.sheetData.start(0, 0);
		}

		/// <summary>
		/// Forward.
		/// </summary>
		/// <param name="sx">column</param>
		/// <param name="sy">row</param>
		/// <param name="row">row object</param>
		/// <param name="cell">cell object</param>
		/// <returns>No cell : false</returns>
		internal bool next(ref int sx, ref int sy, ref CT_row row, ref CT_c cell)
		{
			return worksheet.sheetData.next(ref sx, ref sy, ref row, ref cell);
		}

		// Get last position ----------------------------------------------------
		internal bool GetLastPos(ref int sx, ref int sy, bool dataOnly, bool xOnly)
		{
			return worksheet.sheetData.GetLastPos(ref sx, ref sy, dataOnly, xOnly);
		}

		// Get index position for variable name --------------------------------
		internal bool GetVarIndexPosition(String str, ref int startPos, ref int varCount)
		{
			return varName.GetVarIndexPosition(str, ref startPos, ref varCount);
		}

		// Get Varname definition ---------------------------------------------
		internal XlsxVarNameDef GetVarNameDef(int index)
		{
			return varName.GetVarNameDef(index);
		}
		// Get sheet state --------------------------------------------------------
		internal string GetSheetState()
		{
			// null when the sheet entry has no valid state attribute.
			if (XlsxBaseAttr.IsValid(sheet.state) == false)
			{
				return null;
			}
			return sheet.state.value;
		}

		// Get flag ref change sheet ----------------------------------------------
		internal bool GetChangeRefSheetFlg()
		{
			return isChangeRefSheet;
		}
		// Set flag ref change sheet ----------------------------------------------
		internal void SetChangeRefSheetFlg(bool flg)
		{
			isChangeRefSheet = flg;
		}

		// Get protected sheet mode -----------------------------------------------
		internal bool GetProtectedSheet()
		{
			if (worksheet.sheetProtection != null &&
				XlsxBaseAttr.IsValid(worksheet.sheetProtection.sheet))
			{
				// "1" or "true" counts as protected.
				if (worksheet.sheetProtection.sheet.value == "1" || worksheet.sheetProtection.sheet.value == "true")
				{
					return true;
				}
			}
			return false;
		}
		#endregion

		#region //// Xfno change functions ////////////////////////////////////////
		// Change xfno ------------------------------------------------------------
		protected bool ChangeXfno(int sx, int sy, int ex, int ey,
									ChangeXfnoMode changeMode, Object key)
		{
			// Applies one style part to every cell of the range, creating rows and cells as
			// needed; ex or ey -1 means the single column or row at sx or sy. For each cell, the
			// current xf key is copied and the chosen part mixed in. The cell is then pointed at
			// the xf that SearchXfNo returns for the result.
			if (ex == -1)
			{
				ex = sx;
			}
			if (ey == -1)
			{
				ey = sy;
			}

			for (int i = sy; i <= ey; i++)
			{
				CT_row row = SelectRow(i, true);
				for (int j = sx; j <= ex; j++)
				{
					CT_c cell = row.SelectCell(j, true);
					// A cell with no style index is treated as index 0.
					if (cell.internals == -1)
					{
						cell.internals = 0;
					}
					CT_xf xf = xlsxBookData.GetXf(cell.internals);
					XFKey newKeys = new XFKey();
					if (xf != null)
					{
						xf.xfKey.CopyTo(ref newKeys);
					}
					// Protection is read from the xf's own attributes into the key, with "1" or
					// "true" meaning set.
					if (xf != null && xf.protection != null)
					{
						newKeys.protectionKey.valid = 1;
						if (XlsxBaseAttr.IsValid(xf.protection.locked))
						{
							newKeys.protectionKey.locked = (xf.protection.locked.value == "1" || xf.protection.locked.value == "true") ? 1 : 0;
						}
						if (XlsxBaseAttr.IsValid(xf.protection.hidden))
						{
							newKeys.protectionKey.hidden = (xf.protection.hidden.value == "1" || xf.protection.hidden.value == "true") ? 1 : 0;
						}
					}
					switch (changeMode)
					{
						case ChangeXfnoMode.ChangeBorder:
							MixBorderKey(ref newKeys, (BorderKey)key, 1);
							break;
						case ChangeXfnoMode.ChangeFont:
							MixFontKey(ref newKeys, (FontKey)key, 1);
							break;
						case ChangeXfnoMode.ChangeFill:
							MixFillKey(ref newKeys, (FillKey)key, 1);
							break;
						case ChangeXfnoMode.ChangeNumFmt:
							MixNumFmtKey(ref newKeys, (NumFmtKey)key, 1);
							break;
						case ChangeXfnoMode.ChangeCellStyle:
							MixCellStyleKey(ref newKeys, (CellStyleKey)key, 1);
							break;
						case ChangeXfnoMode.ChangeAlignment:
							MixAlignmentKey(ref newKeys, (AlignmentKey)key, 1);
							break;
						case ChangeXfnoMode.ChangeProtection:
							MixProtectionKey(ref newKeys, (ProtectionKey)key, 1);
							break;
					}
					// A cell still on xf 0 gets bit 0x01, the bit MixAlignmentKey uses for
					// alignment, in every mode except alignment itself.
					if (cell.internals == 0 && changeMode != ChangeXfnoMode.ChangeAlignment)
					{
						newKeys.ApplyFlags |= 0x01;
					}
					int nxf = xlsxBookData.SearchXfNo(newKeys);
					cell.internals = nxf;
					if (XlsxBaseAttr.IsValid(cell.s) == false)
					{
						cell.s = new XlsxBaseAttr();
						cell.s.value = "";
					}
					// LearnAttribute runs only when s had no value before, so a new attribute is
					// registered once.
					int saveValLength = !String.IsNullOrEmpty(cell.s.value) ? cell.s.value.Length : 0;
					cell.s.value = cell.internals.ToString();
					if (saveValLength == 0)
					{
						cell.LearnAttribute("s", null, cell.s, false, -1);
					}
					cell.SetModify();

					// In streaming read mode the change is saved back into the row's current cell
					// info.
					if (((CT_sheetData)cell.parent.parent).streamMode == StreamMode.Read)
					{
						cell.Save(ref row.currentCellInfo);
					}
				}
			}
			return true;
		}
		#endregion

		#region //// Xf key change functions //////////////////////////////////////
		// Mix border key ---------------------------------------------------------
		protected bool MixBorderKey(ref XFKey xfKey, BorderKey borderKey, int mixMode)
		{
			// A null key removes the border: index 0 and bit 0x02 cleared. mixMode 0, no current
			// border or a clear bit replaces the border outright. Otherwise only positions with
			// styleNo above 0 overwrite the current border, and diagonal bits are ORed in with
			// position 4.
			if (borderKey == null)
			{
				xfKey.borderId = 0;
				xfKey.ApplyFlags &= ~0x02;
				return true;
			}
			int nId = -1;
			if (mixMode == 0 || xfKey.borderId == 0 || (xfKey.ApplyFlags & 0x02) == 0)
			{
				nId = xlsxBookData.SearchBorderNo(borderKey);
				xfKey.borderId = nId;
				xfKey.ApplyFlags |= 0x02;
				return true;
			}
			CT_border border = xlsxBookData.GetBorder(xfKey.borderId);
			BorderKey nBorderKey = new BorderKey();
			if (border != null)
			{
				border.borderKey.CopyTo(ref nBorderKey);
			}

			for (int i = 0; i < 7; i++)
			{
				if (borderKey.pos[i].styleNo > 0)
				{
					nBorderKey.pos[i] = borderKey.pos[i];
					if (i == 4)
					{
						nBorderKey.diagonal |= borderKey.diagonal;
					}
				}
			}
			nId = xlsxBookData.SearchBorderNo(nBorderKey);
			xfKey.borderId = nId;
			xfKey.ApplyFlags |= 0x02;
			return true;
		}

		// Mix font key -----------------------------------------------------------
		protected bool MixFontKey(ref XFKey xfKey, FontKey fontKey, int mixMode)
		{
			if (fontKey == null)
			{
				xfKey.fontId = 0;
				xfKey.ApplyFlags &= ~0x08;
				return true;
			}
			// An empty font name returns false before the key is touched; ChangeXfno does not
			// check the result, so the cell is re-indexed with its existing font.
			if (fontKey.name.Length == 0)
			{
				return false;
			}
			int nId = xlsxBookData.SearchFontNo(fontKey);
			xfKey.fontId = nId;
			xfKey.ApplyFlags |= 0x08;
			return true;
		}

		// Mix fill key -----------------------------------------------------------
		protected bool MixFillKey(ref XFKey xfKey, FillKey fillKey, int mixMode)
		{
			if (fillKey == null)
			{
				xfKey.fillId = 0;
				xfKey.ApplyFlags &= ~0x04;
				return true;
			}
			int nId = xlsxBookData.SearchFillNo(fillKey);
			xfKey.fillId = nId;
			xfKey.ApplyFlags |= 0x04;
			return true;
		}

		// Mix numFmt key ---------------------------------------------------------
		protected bool MixNumFmtKey(ref XFKey xfKey, NumFmtKey numFmtKey, int mixMode)
		{
			if (numFmtKey == null)
			{
				xfKey.numFmtId = 0;
				xfKey.ApplyFlags &= ~0x10;
				return true;
			}
			int nId = 0;
			// A positive numFmtId is used as is; otherwise the key is looked up and its internal
			// id used, with 0 when not found.
			if (numFmtKey.numFmtId > 0)
			{
				nId = numFmtKey.numFmtId;
			}
			else
			{
				int i = xlsxBookData.SearchNumFmtNo(numFmtKey);
				if (i >= 0)
				{
					CT_numFmt numFmt = xlsxBookData.GetNumFmt(i);
					if (numFmt != null)
					{
						nId = numFmt.internalNumFmtId;
					}
				}
			}
			xfKey.numFmtId = nId;
			xfKey.ApplyFlags |= 0x10;
			return true;
		}

		// Mix style key ---------------------------------------------------------
		protected bool MixCellStyleKey(ref XFKey xfKey, CellStyleKey cellStyleKey, int mixMode)
		{
			// A cell style sets only xfId and no apply bit; an unknown style gives 0.
			if (cellStyleKey == null)
			{
				xfKey.xfId = 0;
				return true;
			}
			int nId = 0;
			int i = xlsxBookData.SearchCellStyleNo(cellStyleKey);
			if (i >= 0)
			{
				CT_cellStyle cellStyle = xlsxBookData.GetCellStyle(i);
				if (cellStyle != null)
				{
					nId = cellStyle.internalxfId;
				}
			}
			xfKey.xfId = nId;
			return true;
		}

		// Mix alignment key ------------------------------------------------------
		protected bool MixAlignmentKey(ref XFKey xfKey, AlignmentKey alignmentKey, int mixMode)
		{
			if (alignmentKey == null)
			{
				xfKey.ApplyFlags &= ~0x01;
				return true;
			}
			// Sets bit 0x01 and stores the key; a null key only clears the bit.
			xfKey.ApplyFlags |= 0x01;
			xfKey.alignmentKey = alignmentKey;

			return true;
		}

		// Mix protection key ------------------------------------------------------
		protected bool MixProtectionKey(ref XFKey xfKey, ProtectionKey protectionKey, int mixMode)
		{
			if (protectionKey == null)
			{
				xfKey.ApplyFlags &= ~0x20;
				return true;
			}
			xfKey.ApplyFlags |= 0x20;
			// mixMode 0 replaces the protection key; other modes copy locked, hidden and valid
			// into the existing one.
			if (mixMode == 0)
			{
				xfKey.protectionKey = protectionKey;
			}
			else
			{
				xfKey.protectionKey.locked = protectionKey.locked;
				xfKey.protectionKey.hidden = protectionKey.hidden;
				xfKey.protectionKey.valid = protectionKey.valid;
			}
			return true;
		}
		#endregion

		#region //// Drawing functions ///////////////////////////////////////////
		// Set new drawing id -----------------------------------------------------
		internal void SetNewDrawingId(CT_wsDr wsDr, int id)
		{
			// Ids start at the next multiple of 1024 above id (1030 gives 2048), and each mc: node
			// found in wsDr takes the next value, 2049 first.
			int newId = ((id / 1024) + 1) * 1024;
			int saveElementNo = 0;
			while (true)
			{
				CT_AlternateContent mc = (CT_AlternateContent)wsDr.GetMainNode("mc:", ref saveElementNo);
				if (mc == null)
				{	// End of processing
					break;
				}
				newId++;
				CT_Choice choice = mc.choice;
				CT_cNvPr cElement = new CT_cNvPr();
				// The cNvPr of a two-cell anchor is used, or that of a one-cell anchor when
				// present.
				if (choice.twoCellAnchor != null)
				{
					cElement = choice.twoCellAnchor.sp.nvSpPr.cNvPr;
				}
				if (choice.oneCellAnchor != null)
				{
					cElement = choice.oneCellAnchor.sp.nvSpPr.cNvPr;
				}
				cElement.id.value = newId.ToString();
				CT_compatExt compatExt = cElement.extLst.ext.conpatExt;
				String spId = compatExt.spid.value;
				// The spid keeps its text up to and including the first "s" and gets the new id
				// appended.
				String newSpId = spId.Substring(0, spId.IndexOf("s", 0) + 1) + newId.ToString();
				compatExt.spid.value = newSpId;
				// The book's shape and drawing maxima follow the last id assigned.
				xlsxBookData.maxShapeId = newId;
				xlsxBookData.maxDrawingId = newId;
				saveElementNo++;
			}
		}
		#endregion

		#region //// Comments and Vmldrawing ////////
		internal void SetNewVmlData(CT_xml vmlDrawing, int dataNo, int id)
		{
			int cnt = 0;
			String s1 = "";
			String s2 = "";
			String s3 = "";
			// Shape ids start after the next multiple of 1024 above id, as in SetNewDrawingId.
			int newId = ((id / 1024) + 1) * 1024;
			// AltTextData no set
			CT_idmap idmap = vmlDrawing.shapelayout.idmap;
			s1 = idmap.data.value;
			int idx;
			// idmap data is a comma-separated list; each item is replaced by the next numbers
			// after dataNo, and maxVmlDataNo becomes the last one. With "3,4" and dataNo 5, the
			// list becomes "6,7" and the maximum 7.
			if (s1.IndexOf(",") >= 0)
			{
				idx = s1.Length - s1.Replace(",", "").Length;
				for (int i = 0; i <= idx; i++)
				{
					s3 = (++dataNo).ToString();
					if (i != idx)
						s2 = s2 + s3 + ",";
					else
						s2 += s3;
				}
				idmap.data.value = s2;
				idx = s2.LastIndexOf(",");
				s1 = s2.Substring(idx + 1);
				xlsxBookData.maxVmlDataNo = int.Parse(s1);
			}
			else
			{
				s2 = (++dataNo).ToString();
				idmap.data.value = s2;
				xlsxBookData.maxVmlDataNo = int.Parse(s2);
			}
			// id set
			cnt = vmlDrawing.childNodeList.Count;
			for (int i = 0; i < cnt; i++)
			{
				// Each v:shape gets the next id appended after the text up to "_s", stored in spid
				// when present, else in id; maxVmlId follows.
				if (vmlDrawing.childNodeList[i].nodeName == "v:shape")
				{
					newId++;
					CT_shape ct_sp = (CT_shape)vmlDrawing.childNodeList[i].customClass;
					s1 = ct_sp.spid == null ? ct_sp.id.value : ct_sp.spid.value;
					s2 = s1.Substring(0, s1.IndexOf("_s", 0) + 2) + newId.ToString();
					if (ct_sp.spid == null)
						ct_sp.id.value = s2;
					else
						ct_sp.spid.value = s2;
					xlsxBookData.maxVmlId = newId;
				}
			}
		}
		#endregion
		#region OCX操作
		// 画像名の存在チェック
		internal bool CheckImageName(string name)
		{
			// Image name checks, listing and deletion forward to the drawing; without a drawing
			// they return false or null.
			if (xlsxDrawing == null)
			{
				return false;
			}
			return xlsxDrawing.CheckImageName(name);
		}
		// 画像名一覧取得
		internal string[] ImageNames()
		{
			if (xlsxDrawing == null)
			{
				return null;
			}
			return xlsxDrawing.ImageNames();
		}
		// 画像削除
		internal bool DeleteImage(string name)
		{
			if (xlsxDrawing == null)
			{
				return false;
			}
			return xlsxDrawing.DeleteImage(name);
		}
		#endregion
	}
}

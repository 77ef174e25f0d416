/*
 * Edits the areas of defined names and reads the selected sheet's data validation, conditional
 * formatting and hyperlinks into plain result objects. It also sets print margins and deletes,
 * clears, inserts, cuts and pastes rows and columns. Public members first check IsValid and, where
 * they use xlsxBookInfo.xlsxSheetData, that a sheet is selected. Failures go through SetError and
 * the member returns early. Name edits search sheet scope first, then book scope, and after each
 * change write the formula text back and reparse it so the text and its parsed form agree.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO.Compression;
using System.Xml;
using System.Xml.Serialization;
using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator.Xlsx
{
    public partial class XlsxCore : IDisposable
	{
		/// <summary>定義された名前の範囲を追加する</summary>
		public void AppendRange(string cellName, Rectangle rc)
		{
			// Adds rc as a new area to cellName, but only when one of the name's existing areas
			// already lies on the selected sheet. Otherwise nothing changes and no error is set.
			if (!IsValid())
				return;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			DefinedNameKey search = new DefinedNameKey();
			search.name = cellName;
			search.createMode = false;
			search.localSheetId = xlsxBookInfo.sheetNo;
			while (true)
			{
				int defNo = xlsxBookInfo.xlsxBookData.SearchDefinedNameNo(search);
				if (defNo >= 0)
				{
					CT_definedName definedName = xlsxBookInfo.xlsxBookData.GetDefinedName(defNo);
					if (definedName != null)
					{
						int sheetId = 1;
						int x = -1;
						int y = -1;
						int w = -1;
						int h = -1;
						// fc is a separate parse used only to read the current areas. The change
						// itself goes through definedName.formulaCtrl.
						FormulaCtrl fc = new FormulaCtrl();
						fc.AnalysString(definedName.nodeValue, null, xlsxBookInfo.xlsxBookData);
						int areaCount = 0;
						for (int i = 0; ; i++)
						{
							// Areas are read by index until GetAreaAddress fails or reports no
							// areas. Each area's sheetId is compared with the selected sheet's
							// sheetId attribute, not with its position.
							bool ret = fc.GetAreaAddress(i, ref areaCount, ref sheetId, ref x, ref y, ref w, ref h);
							if (!ret || areaCount == 0)
								break;
							int sheetNo = 0;
							int.TryParse(xlsxBookInfo.xlsxSheetData.sheet.sheetId.value, out sheetNo);
							if (sheetNo == sheetId)
							{
								// SetAreaAddress is called with index -1. FlashString then writes
								// the formula back into nodeValue, AnalysString reparses it, and
								// SetModify marks the name changed. Only the first match is
								// edited.
								ret = definedName.formulaCtrl.SetAreaAddress(-1, sheetId, rc.X, rc.Y, rc.Width, rc.Height);
								definedName.formulaCtrl.FlashString(ref definedName.nodeValue);
								definedName.formulaCtrl.AnalysString(definedName.nodeValue, null, ((CT_workbook)definedName.parent.parent).xlsxBookData);
								definedName.SetModify();
								return;
							}
						}
					}
				}

				// The second pass retries with book scope (-1), and the loop ends after it.
				if (search.localSheetId == -1)
					break;
				search.localSheetId = -1;
			}
		}

		/// <summary>定義された名前の範囲を削除する</summary>
		public void DeleteRange(string cellName, Rectangle rc)
		{
			// Removes the area that equals rc in all four values on the selected sheet. When that
			// is the name's only area, the whole name is deleted through DeleteName with the scope
			// being searched.
			if (!IsValid())
				return;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			DefinedNameKey search = new DefinedNameKey();
			search.name = cellName;
			search.createMode = false;
			search.localSheetId = xlsxBookInfo.sheetNo;
			while (true)
			{
				int defNo = xlsxBookInfo.xlsxBookData.SearchDefinedNameNo(search);
				if (defNo >= 0)
				{
					CT_definedName definedName = xlsxBookInfo.xlsxBookData.GetDefinedName(defNo);
					if (definedName != null)
					{
						int sheetId = 1;
						int x = -1;
						int y = -1;
						int w = -1;
						int h = -1;
						FormulaCtrl fc = new FormulaCtrl();
						fc.AnalysString(definedName.nodeValue, null, xlsxBookInfo.xlsxBookData);
						int areaCount = 0;
						for (int i = 0; ; i++)
						{
							bool ret = fc.GetAreaAddress(i, ref areaCount, ref sheetId, ref x, ref y, ref w, ref h);
							if (!ret || areaCount == 0)
								break;
							int sheetNo = 0;
							int.TryParse(xlsxBookInfo.xlsxSheetData.sheet.sheetId.value, out sheetNo);
							if (sheetNo == sheetId && x == rc.X && y == rc.Y && w == rc.Width && h == rc.Height)
							{
								if (areaCount == 1)
								{
									DeleteName(cellName, search.localSheetId);
									return;
								}
								// After removal, the book data is refreshed and fc is reparsed so
								// that indexes match the shorter list. i-- then rereads the area
								// that moved into slot i.
								ret = definedName.formulaCtrl.DelAreaAddress(i);
								definedName.formulaCtrl.FlashString(ref definedName.nodeValue);
								definedName.formulaCtrl.AnalysString(definedName.nodeValue, null, ((CT_workbook)definedName.parent.parent).xlsxBookData);
								definedName.SetModify();
								xlsxBookInfo.xlsxBookData.SetElementData();
								fc.AnalysString(definedName.nodeValue, null, xlsxBookInfo.xlsxBookData);
								i--;
							}
						}
					}
				}

				if (search.localSheetId == -1)
					break;
				search.localSheetId = -1;
			}
		}

		/// <summary>定義された名前を削除する</summary>
		public void DeleteName(string cellName, int index)
		{
			// index is the scope of the name to delete, or -2 to remove every name equal to
			// cellName ignoring case, whatever its scope.
			if (!IsValid())
				return;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (index == -2)
			{
				//定義された名前群
				CT_workbook workbook = xlsxBookInfo.xlsxBookData.workbook;
				int definedCount = workbook.definedNames.mainNodeList.Count;
				for (int i = 0; i < definedCount; i++)
				{
					CT_definedName definedName = (CT_definedName)workbook.definedNames.mainNodeList[i];
					string name = definedName.name.value;
					if (String.Compare(cellName, name, true) == 0)
					{
						definedName = null;
						// Decreasing definedCount and i keeps the loop on the element that slid
						// into position i after RemoveAt.
						workbook.definedNames.mainNodeList.RemoveAt(i);
						workbook.definedNames.SetModify();
						definedCount--;
						i--;
					}
				}
			}
			else
			{
				//定義された名前群
				DefinedNameKey search = new DefinedNameKey();
				search.name = cellName;
				search.createMode = false;
				search.localSheetId = index;
				int defNo = xlsxBookInfo.xlsxBookData.SearchDefinedNameNo(search);
				if (defNo >= 0)
				{
					CT_definedName definedName = xlsxBookInfo.xlsxBookData.GetDefinedName(defNo);
					if (definedName != null)
					{
						string name = definedName.name.value;
						if (String.Compare(cellName, name, true) == 0)
						{
							CT_workbook workbook = xlsxBookInfo.xlsxBookData.workbook;
							definedName = null;
							// The search result defNo is used directly as the position in
							// mainNodeList.
							workbook.definedNames.mainNodeList.RemoveAt(defNo);
							workbook.definedNames.SetModify();
						}
					}
				}
			}

			// SetElementData runs on both paths, including when nothing was removed.
			xlsxBookInfo.xlsxBookData.SetElementData();

		}

		/// <summary>結合時の参照エリアのチェックモード</summary>
		public bool MergeCellAreaCheckMode
		{
			set
			{
				if (!IsValid())
					return;

				if (xlsxBookInfo.xlsxSheetData == null)
				{
					SetError(ErrorNo.NoSelect);
					return;
				}

				xlsxBookInfo.xlsxSheetData.MergeCellAreaCheckMode = value;
			}
		}

		/// <summary>共有文字列</summary>
		public int SharedStringCount
		{
			get
			{
				if (!IsValid())
					return 0;

				return xlsxBookInfo.xlsxBookData.GetSharedStringCount();
			}
		}
		/// <summary>共有文字列</summary>
		public string GetSharedString(int index)
		{
			if (!IsValid())
				return null;

			return xlsxBookInfo.xlsxBookData.GetSharedString(index);
		}
		/// <summary>データ検証</summary>
		public int GetDataValidationCount()
		{
			if (!IsValid())
				return 0;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return 0;
			}

			return xlsxBookInfo.xlsxSheetData.GetDataValidationCount();
		}
		/// <summary>データ検証</summary>
		public DataValidation GetDataValidation(int index)
		{
			// Returns null when index selects no validation. Boolean attributes such as allowBlank
			// become 1 or 0 and are left unset when absent.
			if (!IsValid())
				return null;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return null;
			}

			DataValidation dataValidation = null;
			CT_dataValidation ct_dataValidation = xlsxBookInfo.xlsxSheetData.GetDataValidation(index);
			if (ct_dataValidation != null)
			{
				dataValidation = new DataValidation();

				if (XlsxBaseAttr.IsValid(ct_dataValidation.type))
					dataValidation.type = (DataValidationType)ST_DataValidationType.GetIndex(ct_dataValidation.type.value);
				if (XlsxBaseAttr.IsValid(ct_dataValidation._operator))
					dataValidation._operator = (DataValidationOperator)ST_DataValidationOperatorType.GetIndex(ct_dataValidation._operator.value);

				if (XlsxBaseAttr.IsValid(ct_dataValidation.allowBlank))
					dataValidation.allowBlank = Convert.ToInt32(XmlConvert.ToBoolean(ct_dataValidation.allowBlank.value));
				if (XlsxBaseAttr.IsValid(ct_dataValidation.showInputMessage))
					dataValidation.showInputMessage = Convert.ToInt32(XmlConvert.ToBoolean(ct_dataValidation.showInputMessage.value));
				if (XlsxBaseAttr.IsValid(ct_dataValidation.showErrorMessage))
					dataValidation.showErrorMessage = Convert.ToInt32(XmlConvert.ToBoolean(ct_dataValidation.showErrorMessage.value));

				if (XlsxBaseAttr.IsValid(ct_dataValidation.promptTitle))
					dataValidation.promptTitle = ct_dataValidation.promptTitle.value;
				if (XlsxBaseAttr.IsValid(ct_dataValidation.prompt))
					dataValidation.prompt = ct_dataValidation.prompt.value;
				if (XlsxBaseAttr.IsValid(ct_dataValidation.errorTitle))
					dataValidation.errorTitle = ct_dataValidation.errorTitle.value;
				if (XlsxBaseAttr.IsValid(ct_dataValidation.error))
					dataValidation.error = ct_dataValidation.error.value;

				if (XlsxBaseAttr.IsValid(ct_dataValidation.sqref))
				{
					//対象セル
					string[] cells = ct_dataValidation.sqref.value.Split(' ');
					dataValidation.cellPositions = new CellPositionCollection();
					for (int i = 0; i < cells.Length; i++)
						dataValidation.cellPositions.Add(new CellPosition(cells[i]));
				}
				switch (dataValidation.type)
				{
					case DataValidationType.list:   //リスト

						if (ct_dataValidation.formula1 == null)
							break;

						// Any double quote marks formula1 as an inline list. The quotes at both
						// ends are trimmed and the rest is split on commas, so "Yes,No" gives Yes
						// and No.
						if (ct_dataValidation.formula1.nodeValue.Contains("\""))
						{
							string source = ct_dataValidation.formula1.nodeValue;
							source = source.Trim('"');
							dataValidation.data = source.Split(',');
							break;
						}
						else
						{
							int x1 = -1;
							int y1 = -1;
							int x2 = -1;
							int y2 = -1;
							int w = -1;
							int h = -1;
							// Otherwise formula1 is tried as an A1 reference on the selected
							// sheet. A single cell leaves x2 and y2 negative, so they take x1 and
							// y1 and one cell is read. Empty cells add nothing.
							bool sts = XlsxShared.A1toXYW(ct_dataValidation.formula1.nodeValue, ref x1, ref y1, ref x2, ref y2, ref w, ref h);
							List<string> list = new List<string>();
							if (sts)
							{
								if (x2 < 0)
									x2 = x1;
								if (y2 < 0)
									y2 = y1;
								for (int y = y1; y <= y2; y++)
								{
									for (int x = x1; x <= x2; x++)
									{
										Object val = Pos(x, y).Value;
										if (val != null)
											list.Add(val.ToString());
									}
								}
							}
							else
							{
								List<int> sheetIds = new List<int>();
								// Text that is not A1 is resolved as a defined name. Each
								// rectangle comes with its sheetId, and a negative Width or Height
								// makes it end at its own start column or row.
								Rectangle[] rects = NameRangePos(ct_dataValidation.formula1.nodeValue, true, ref sheetIds);
								if (rects != null)
								{
									int sheetNo = 0;
									int.TryParse(xlsxBookInfo.xlsxSheetData.sheet.sheetId.value, out sheetNo);
									for (int n = 0; n < rects.Length; n++)
									{
										Rectangle rect = rects[n];
										int sheetId = sheetIds[n];
										int wr = rect.Width >= 0 ? rect.Width : rect.X;
										int hr = rect.Height >= 0 ? rect.Height : rect.Y;
										for (int y = rect.Y; y <= hr; y++)
										{
											for (int x = rect.X; x <= wr; x++)
											{
												// Cells on the selected sheet are read through Pos.
												// Cells on another sheet are found by sheetId in
												// sheetDataList and read raw, where a missing cell
												// or an unconverted value adds nothing.
												if (sheetId == sheetNo)
												{
													Object val = Pos(x, y).Value;
													if (val != null)
														list.Add(val.ToString());
												}
												else
												{
													int sheetDataCount = xlsxBookInfo.xlsxBookData.sheetDataList.Count;
													for (int i = 0; i < sheetDataCount; i++)
													{
														int sheetIdData = 0;
														int.TryParse(xlsxBookInfo.xlsxBookData.sheetDataList[i].sheet.sheetId.value, out sheetIdData);
														if (sheetId == sheetIdData)
														{
															CT_c ct_c = xlsxBookInfo.xlsxBookData.sheetDataList[i].worksheet.sheetData.SelectCell(x, y);
															if (ct_c == null)
																break;
															Object valo = null;
															XlsxCellValue xlsxCellValue = new XlsxCellValue();
															ct_c.GetCellValue(ref xlsxCellValue);
															try
															{
																switch (xlsxCellValue.valueType)
																{
																	case XlsxCellValueType.Int64:
																		valo = xlsxCellValue.i64Val;
																		break;
																	case XlsxCellValueType.Long:
																		valo = xlsxCellValue.lVal;
																		break;
																	case XlsxCellValueType.Double:
																	case XlsxCellValueType.Error:
																		valo = xlsxCellValue.dblVal;
																		break;
																	case XlsxCellValueType.String:
																		valo = xlsxCellValue.s;
																		break;
																	case XlsxCellValueType.FormulaS:
																		valo = xlsxCellValue.strVal;
																		break;
																	case XlsxCellValueType.DateString:
																		// A date string that DateTime.Parse rejects is
																		// swallowed by the catch, which leaves valo null.
																		valo = DateTime.Parse(xlsxCellValue.s);
																		break;
																}
															}
															catch { }
															if (valo == null)
																break;
															list.Add(valo.ToString());
															break;
														}
													}
												}
											}
										}
									}
								}
							}
							dataValidation.data = list.ToArray();
							break;
						}

					case DataValidationType.custom:   //ユーザー設定
						if (ct_dataValidation.formula1 == null)
							break;
						dataValidation.data = new string[] { ct_dataValidation.formula1.nodeValue };
						break;

					default:

						// Other types store numeric bounds in min and max, and a non-numeric bound
						// goes into data instead. With formula1 A1 and formula2 10, data is A1 and
						// max is 10. With A1 and B1, data holds both. With 1 and B1, min is 1 and
						// data is B1.
						double d = 0.0;
						if (ct_dataValidation.formula1 != null)
						{
							if (double.TryParse(ct_dataValidation.formula1.nodeValue, NumberStyles.Float, CultureInfo.InvariantCulture, out d))
								dataValidation.min = d;
							else
								dataValidation.data = new string[] { ct_dataValidation.formula1.nodeValue };
						}

						if (ct_dataValidation.formula2 != null)
						{
							if (double.TryParse(ct_dataValidation.formula2.nodeValue, NumberStyles.Float, CultureInfo.InvariantCulture, out d))
								dataValidation.max = d;
							else if(dataValidation.data != null && ct_dataValidation.formula1 != null)
								dataValidation.data = new string[] { ct_dataValidation.formula1.nodeValue, ct_dataValidation.formula2.nodeValue };
							else
								dataValidation.data = new string[] { ct_dataValidation.formula2.nodeValue };
						}

						break;
				}
			}
			return dataValidation;
		}

		/// <summary>条件付き書式数を返す</summary>
		public int GetConditionalFormattingCount()
		{
			if (!IsValid())
				return 0;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return 0;
			}

			return xlsxBookInfo.xlsxSheetData.GetConditionalFormattingCount();
		}

		/// <summary>条件付き書式情報を返す</summary>
		public ConditionalFormatting GetConditionalFormatting(int index)
		{
			// Builds one rule per cfRule child. Each of type, dxfId, stopIfTrue, operator and
			// priority that is absent becomes -1. A rule's formulas are the texts of its child
			// nodes in order, and its style comes from GetFormatting.
			if (!IsValid())
				return null;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return null;
			}

			ConditionalFormatting conditionalFormatting = null;
			CT_conditionalFormatting ct_conditionalFormatting = xlsxBookInfo.xlsxSheetData.GetConditionalFormatting(index);
			if (ct_conditionalFormatting != null)
			{
				conditionalFormatting = new ConditionalFormatting();

				// sqref is taken as a single CellPosition without splitting on spaces.
				conditionalFormatting.cellPosition = new CellPosition(ct_conditionalFormatting.sqref.value);

				int count = ct_conditionalFormatting.mainNodeList.Count;
				//cfRule集
				for (int i = 0; i < count; i++)
				{
					CT_cfRule ct_cfRule = (CT_cfRule)ct_conditionalFormatting.mainNodeList[i];
					ConditionalFormattingRule conditionalFormattingRule = new ConditionalFormattingRule();

					conditionalFormattingRule.type = XlsxBaseAttr.IsValid(ct_cfRule.type) ? ST_CfType.GetIndex(ct_cfRule.type.value) : -1;

					int dxfId = XlsxBaseAttr.IsValid(ct_cfRule.dxfId) ? Convert.ToInt32(ct_cfRule.dxfId.value) : -1;
					conditionalFormattingRule.dxf = GetFormatting(dxfId);

					conditionalFormattingRule.stopIfTrue = XlsxBaseAttr.IsValid(ct_cfRule.stopIfTrue) ? Convert.ToInt32(XmlConvert.ToBoolean(ct_cfRule.stopIfTrue.value)) : -1;
					conditionalFormattingRule._operator = XlsxBaseAttr.IsValid(ct_cfRule._operator) ?  ST_ConditionalFormattingOperatorType.GetIndex(ct_cfRule._operator.value) : -1;
					conditionalFormattingRule.priority = XlsxBaseAttr.IsValid(ct_cfRule.priority) ? Convert.ToInt32(ct_cfRule.priority.value) : -1;

					int fomeCount = ct_cfRule.mainNodeList.Count;
					conditionalFormattingRule.formula = new string[fomeCount];
					for (int j = 0; j < fomeCount; j++)
					{
						conditionalFormattingRule.formula[j] = ct_cfRule.mainNodeList[j].nodeValue;
					}
					conditionalFormatting.cfRules.Add(conditionalFormattingRule);
				}
			}
			return conditionalFormatting;
		}
		/// <summary>条件付き書式に設定されたスタイル</summary>
		Formatting GetFormatting(int dxfId)
		{
			// Converts differential format dxfId into a Formatting, or returns null when there is
			// none. Only the parts present in the dxf are filled.
			if (!IsValid())
				return null;

			CT_dxf ct_dxf = xlsxBookInfo.xlsxBookData.Getdxf(dxfId);
			if (ct_dxf == null)
				return null;

			Formatting formatting = new Formatting();
			if (ct_dxf.font != null)
			{
				if (ct_dxf.font.b != null)
				{
					// A b, i or strike element without val counts as on (1). With val, it is 0 or
					// 1 from the XML boolean.
					formatting.b = XlsxBaseAttr.IsValid(ct_dxf.font.b.val) ? Convert.ToInt32(XmlConvert.ToBoolean(ct_dxf.font.b.val.value)) : 1;
				}
				if (ct_dxf.font.i != null)
				{
					formatting.i = XlsxBaseAttr.IsValid(ct_dxf.font.i.val) ? Convert.ToInt32(XmlConvert.ToBoolean(ct_dxf.font.i.val.value)) : 1;
				}
				if (ct_dxf.font.strike != null)
				{
					formatting.strike = XlsxBaseAttr.IsValid(ct_dxf.font.strike.val) ? Convert.ToInt32(XmlConvert.ToBoolean(ct_dxf.font.strike.val.value)) : 1;
				}
				if (ct_dxf.font.u != null)
				{
					if (XlsxBaseAttr.IsValid(ct_dxf.font.u.val))
					{
						// For underline, none gives 0, double gives 2, and any other value or a
						// missing val gives 1.
						switch (ct_dxf.font.u.val.value)
						{
							case "none":
								formatting.u = 0;
								break;
							case "double":
								formatting.u = 2;
								break;
							default:
								formatting.u = 1;
								break;
						}
					}
					else
						formatting.u = 1;
				}

				// Color fields fall back to 0 or false when the font has no color or lacks that
				// attribute. rgb comes from GetColor on the color definition.
				formatting.indexed = (UInt32)(((ct_dxf.font.color != null) && (ct_dxf.font.color.indexed != null)) ? ct_dxf.font.color.colorDefine.indexed : 0);
				formatting._auto = ((ct_dxf.font.color != null) && (ct_dxf.font.color._auto != null)) ? ct_dxf.font.color.colorDefine._auto : false;
				formatting.theme = (UInt32)(((ct_dxf.font.color != null) && (ct_dxf.font.color.theme != null)) ? ct_dxf.font.color.colorDefine.theme: 0);
				formatting.tint = ((ct_dxf.font.color != null) && (ct_dxf.font.color.tint != null)) ? ct_dxf.font.color.colorDefine.tint : 0.0;
				formatting.rgb = (UInt32)((ct_dxf.font.color != null) ? GetColor(ct_dxf.font.color.colorDefine, false) : 0);

			}
			if (ct_dxf.numFmt != null)
			{
				formatting.ifmt = (short)ct_dxf.numFmt.internalNumFmtId;
				if (XlsxBaseAttr.IsValid(ct_dxf.numFmt.formatCode))
					formatting.formatCode = ct_dxf.numFmt.formatCode.value;
			}
			if (ct_dxf.fill != null)
			{
				FillKey fillKey = ct_dxf.fill.fillKey;
				// patternType is stored one lower, so 0 maps to -1. When fls is 1, the flag passed
				// to GetColor is inverted for both the background and foreground colors.
				formatting.fls = (fillKey.attr.patternType > 0) ? (short)(fillKey.attr.patternType - 1) : (short)(-1);
				formatting.icvBack = (int)GetColor(fillKey.attr.bgcol, ((formatting.fls == 1) ? false : true));
				formatting.icvFore = (int)GetColor(fillKey.attr.fgcol, ((formatting.fls == 1) ? true : false));
			}
			if (ct_dxf.protection != null)
			{
				if (XlsxBaseAttr.IsValid(ct_dxf.protection.hidden))
					formatting.fHidden = (short)((ct_dxf.protection.hidden.value == "1" || ct_dxf.protection.hidden.value == "true") ? 1 : 0);
				if (XlsxBaseAttr.IsValid(ct_dxf.protection.locked))
					formatting.fLocked = (short)((ct_dxf.protection.locked.value == "1" || ct_dxf.protection.locked.value == "true") ? 1 : 0);
			}

			if (ct_dxf.border != null)
			{
				// borderKey.pos holds left, right, top, bottom and diagonal at indexes 0 to 4.
				// Style numbers are stored one lower, with 0 staying 0.
				BorderKey borderKey = ct_dxf.border.borderKey;
				if (ct_dxf.border.left != null)
				{
					formatting.icvLeft = (int)GetColor(borderKey.pos[0].col, false);
					formatting.dgLeft = (short)((borderKey.pos[0].styleNo > 0) ? borderKey.pos[0].styleNo - 1 : 0);
				}
				if (ct_dxf.border.top != null)
				{
					formatting.icvTop = (int)GetColor(borderKey.pos[2].col, false);
					formatting.dgTop = (short)((borderKey.pos[2].styleNo > 0) ? borderKey.pos[2].styleNo - 1 : 0);
				}
				if (ct_dxf.border.right != null)
				{
					formatting.icvRight = (int)GetColor(borderKey.pos[1].col, false);
					formatting.dgRight = (short)((borderKey.pos[1].styleNo > 0) ? borderKey.pos[1].styleNo - 1 : 0);
				}
				if (ct_dxf.border.bottom != null)
				{
					formatting.icvBottom = (int)GetColor(borderKey.pos[3].col, false);
					formatting.dgBottom = (short)((borderKey.pos[3].styleNo > 0) ? borderKey.pos[3].styleNo - 1 : 0);
				}
				if (ct_dxf.border.diagonal != null)
				{
					formatting.icvDiag = (int)GetColor(borderKey.pos[4].col, false);
					formatting.dgDiag = (short)((borderKey.pos[4].styleNo > 0) ? borderKey.pos[4].styleNo - 1 : 0);
				}
				formatting.grbitDiag = (short)borderKey.diagonal;
			}

			return formatting;
		}
		/// <summary>ハイパーリンク数を返す</summary>
		public int GetHyperlinkCount()
		{
			if (!IsValid())
				return 0;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return 0;
			}

			return xlsxBookInfo.xlsxSheetData.GetHyperlinkCount();
		}

		/// <summary>ハイパーリンク情報を返す</summary>
		public Hyperlink GetHyperlink(int index)
		{
			if (!IsValid())
				return null;

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return null;
			}

			Hyperlink hyperlink = null;
			CT_hyperlink ct_hyperlink = xlsxBookInfo.xlsxSheetData.GetHyperlink(index);

			// Only links with a relationship id are returned, with the target read from the
			// sheet's relationships. Others give null.
			if ((ct_hyperlink != null) && (ct_hyperlink.r_id != null))
			{
				hyperlink = new Hyperlink();
				hyperlink.cellPosition = new CellPosition(ct_hyperlink.reference.value);
				int idNo = -1;
				CT_Relationship ct_Relationship = xlsxBookInfo.xlsxSheetData.sheetRelationships.SelectId(ct_hyperlink.r_id.value, ref idNo);
				hyperlink.hyperlink = ct_Relationship.Target.value;
			}
			return hyperlink;
		}

		/// <summary>印刷マージンを設定する</summary>
		public void SetMargin(int left, int right, int top, int bottom)
		{
			if (!IsValid())
				return;

			// Values are in millimeters. A negative one becomes 20 for left and right or 25 for
			// top and bottom.
			if (left < 0 )
				left = (int)(20);
			if (right < 0 )
				right = (int)(20);
			if (top < 0)
				top = (int)(25);
			if (bottom < 0 )
				bottom = (int)(25);

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}
			// Dividing by 25.4 gives inches, so 20 becomes about 0.787. The last two arguments are
			// passed as -1.
			bool sts = xlsxBookInfo.xlsxSheetData.SetPageMargins(left / 25.4, right / 25.4, top / 25.4, bottom / 25.4, -1, -1);
			if (sts == false)
			{
				SetError(ErrorNo.FileLapping);
				return;
			}
		}

		/// <summary>引数で指定したキーをもつ行を削除</summary>
		public void RowDelete(int sy, int count)
		{
			if (!IsValid())
				return;

			// Row and column edits are refused in StreamMode.SingleThread.
			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (sy < 0 || sy > _MAX_ROW)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			// count must be at least 1, with sy + count at most _MAX_ROW + 1, so at sy = _MAX_ROW
			// only a count of 1 passes.
			if (count <= 0 || (sy + count) > (_MAX_ROW+1))
			{
				SetError(ErrorNo.CloseError);
				return;
			}

			// RowClear calls the same method with false for its third argument.
			xlsxBookInfo.xlsxSheetData.RowDelete(sy, count, true);
			return;
		}

		/// <summary>引数で指定したキーをもつ行を削除</summary>
		public void TableRowDelete(int sy, int count)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (sy < 0 || sy > _MAX_ROW)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if (count <= 0 || (sy + count) > (_MAX_ROW + 1))
			{
				SetError(ErrorNo.CloseError);
				return;
			}

			// TableRowDelete uses the same checks as RowDelete and then delegates to the sheet's
			// TableRowDelete.
			xlsxBookInfo.xlsxSheetData.TableRowDelete(sy, count);
			return;
		}
		/// <summary>引数で指定したキーをもつ行をクリア</summary>
		public void RowClear(int sy, int count)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (sy < 0 || sy > _MAX_ROW)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if (count <= 0 || (sy + count) > (_MAX_ROW + 1))
			{
				SetError(ErrorNo.CloseError);
				return;
			}

			xlsxBookInfo.xlsxSheetData.RowDelete(sy, count, false);
			return;
		}

		/// <summary>引数で指定した場所に行を挿入</summary>
		public void RowInsert(int sy, int count)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (sy < 0 || sy > _MAX_ROW)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if (count <= 0 || (sy + count) > (_MAX_ROW + 1))
			{
				SetError(ErrorNo.CloseError);
				return;
			}

			// RowInsert applies the same range rule as RowDelete before delegating.
			xlsxBookInfo.xlsxSheetData.RowInsert(sy, count);
		}

		/// <summary>引数で指定した場所に行を挿入</summary>
		public void TableRowInsert(int sy, int count)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (sy < 0 || sy > _MAX_ROW)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if (count <= 0 || (sy + count) > (_MAX_ROW + 1))
			{
				SetError(ErrorNo.CloseError);
				return;
			}

			xlsxBookInfo.xlsxSheetData.TableRowInsert(sy, count);
		}

		/// <summary>引数で指定した行を切り取り</summary>
		public void RowCopy(int sy, int dy)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			// dy may be -1, which clips row sy without pasting so that a later RowPaste can place
			// it. sy equal to dy is rejected.
			if (sy < 0 || sy > _MAX_ROW || ((dy < 0 || dy > _MAX_ROW) && dy != -1) || (sy == dy))
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			ErrorNo err = ErrorNo.None;
			// Only one row is clipped. A paste failure overwrites a clip failure in err, and
			// SetError is called even when err is None.
			if (!xlsxBookInfo.xlsxSheetData.RowClip(sy, 1))
				err = ErrorNo.RowClipError;

			if ((dy != -1) && !xlsxBookInfo.xlsxSheetData.RowPaste(dy))
				err = ErrorNo.RowPasteError;

			SetError(err);
		}

		/// <summary>引数で指定した行を貼り付け</summary>
		public void RowPaste(int dy)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (dy < 0 || dy > _MAX_ROW)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			ErrorNo err = ErrorNo.None;
			if (!xlsxBookInfo.xlsxSheetData.RowPaste(dy))
				err = ErrorNo.RowPasteError;

			SetError(err);
		}

		/// <summary>引数で指定した行を切り取り指定シートにコピー</summary>
		public void RowCopyEx(int sheetNo, int sy, int dy, int count)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (sy < 0 || sy > _MAX_ROW)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if ((dy < 0 || dy > _MAX_ROW) && dy != -1)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if (dy + count > (_MAX_ROW + 1))
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			// count rows are clipped from the selected sheet and pasted into the sheet that
			// SelectSheet returns for sheetNo. A paste failure is reported as
			// ErrorNo.RowClipError.
			if (!xlsxBookInfo.xlsxSheetData.RowClip(sy, count))
			{
				SetError(ErrorNo.RowClipError);
				return;
			}

			XlsxSheetData xlsxSheetData = xlsxBookInfo.xlsxBookData.SelectSheet(sheetNo);
			if (xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			ErrorNo err = ErrorNo.None;
			if (!xlsxSheetData.RowPaste(dy))
				err = ErrorNo.RowClipError;

			SetError(err);
		}

		/// <summary>引数で指定したキーをもつ列を削除</summary>
		public void ColumnDelete(int sx, int count)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (sx < 0 || sx > _MAX_COLUMN)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			// Unlike the row methods, a count of 0 passes this check.
			if (count < 0 || (sx + count) > (_MAX_COLUMN + 1))
			{
				SetError(ErrorNo.CloseError);
				return;
			}

			xlsxBookInfo.xlsxSheetData.ColumnDelete(sx, count, true);

			return;

		}
		/// <summary>引数で指定したキーをもつ列をクリア</summary>
		public void ColumnClear(int sx, int count)
		{
			if (!IsValid())
				return;

			if (streamMode == StreamMode.SingleThread)
			{
				SetError(ErrorNo.NotSupported);
				return;
			}

			if (xlsxBookInfo.xlsxSheetData == null)
			{
				SetError(ErrorNo.NoSelect);
				return;
			}

			if (sx < 0 || sx > _MAX_COLUMN)
			{
				SetError(ErrorNo.RowOrColumnError);
				return;
			}

			if (count < 0 || (sx + count) > (_MAX_COLUMN + 1))
			{
				SetError(ErrorNo.CloseError);
				return;
			}

			// ColumnClear calls ColumnDelete with false, where ColumnDelete passes true.
			xlsxBookInfo.xlsxSheetData.ColumnDelete(sx, count, false);

			return;

		}
    }
}

/*
 * Writes formulas into cells and reads back cell values, cell attributes, number formats, merged
 * ranges and page settings for the current sheet held in xlsxBookInfo; it also draws borders and
 * adds pictures, lines, shapes and text boxes to that sheet. Each public method first calls
 * IsValid and, where it needs a sheet, checks xlsxBookInfo.xlsxSheetData, recording
 * SheetNoInitialize through SetError when it is null. Write methods turn caller values into an
 * XlsxCellValue or XlsxDrawValue and hand it to the sheet data. Drawing methods take their anchor
 * from GetCellScope, size it with SetShapePosition and register it with CreateDrawData. Read
 * methods query XlsxSheetData and XlsxBookData and map their values onto the caller's ref
 * parameters.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Drawing;
using JalvoRia.Xlsx;

namespace JalvoRia.ExcelCreator.Xlsx
{
    public partial class XlsxCore : IDisposable
    {
        /// <summary>
        /// Write function
        /// </summary>
        /// <param name="function">Function string</param>
        /// <param name="answer">Answer data (int, double, string)</param>		
        public void Func2(string function, Object answer)
        {
            // Returns silently on an invalid object or an empty function, while a one-character
            // function is reported as NoFunctionString.
            if (!IsValid()) return;
            if (string.IsNullOrEmpty(function)) return;
            if (function.Length <= 1)
            {
                SetError(ErrorNo.NoFunctionString);
                return;
            }
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            string posString = cellString;
            string restPosString = "";
            string varString = "";
            ErrorNo errNo = ErrorNo.Ok;

            bool isVarDefCell = false;
            // The value starts as a string-result formula holding only the formula text; the
            // switch below may switch it to a numeric result and attach a cached answer.
            XlsxCellValue cellValue = new XlsxCellValue();
            cellValue.valueType = XlsxCellValueType.FormulaS;
            cellValue.s = function;

            if (answer != null)
            {
                Type answerType = answer.GetType();
                TypeCode typeCode = Type.GetTypeCode(answerType);

                try
                {
                    // Dispatches on TypeCode, so boxed numeric types share one branch. Strings,
                    // chars, booleans and other objects fall to default and are stored as their
                    // ToString text.
                    switch (typeCode)
                    {
                        case TypeCode.Double:
                            cellValue.valueType = XlsxCellValueType.FormulaV;
                            cellValue.dblVal = Convert.ToDouble(answer);
                            break;

                        case TypeCode.DateTime:
                            DateTime date = Convert.ToDateTime(answer);
                            cellValue.valueType = XlsxCellValueType.FormulaV;
                            // Dates are stored as OLE Automation serial numbers. For example,
                            // 2000-01-01 00:00 becomes 36526.0.
                            cellValue.dblVal = date.ToOADate();
                            break;

                        case TypeCode.SByte:
                        case TypeCode.Byte:
                        case TypeCode.Int16:
                        case TypeCode.UInt16:
                        case TypeCode.Int32:
                        case TypeCode.UInt32:
                        case TypeCode.Int64:
                        case TypeCode.UInt64:
                        case TypeCode.Single:
                        case TypeCode.Decimal:
                            cellValue.valueType = XlsxCellValueType.FormulaV;
                            cellValue.dblVal = Convert.ToDouble(answer);
                            // Because -0.0 == 0.0 is true, both zeros end up stored as positive
                            // zero.
                            if (cellValue.dblVal == -0.0) cellValue.dblVal = 0.0;

                            // Only the Single and Decimal conversions here can give a non-finite
                            // double; a float NaN or infinity stops the write with
                            // InvalidParameter before any cell is touched.
                            if (double.IsNaN(cellValue.dblVal) || double.IsInfinity(cellValue.dblVal))
                            {
                                SetError(ErrorNo.InvalidParameter);
                                return;
                            }
                            break;

                        case TypeCode.DBNull:
                            // no operation
                            break;

                        default:
                            // An empty ToString result leaves the cell as a formula with no cached
                            // string value.
                            string s = answer.ToString();
                            if (s.Length != 0)
                            {
                                cellValue.valueType = XlsxCellValueType.FormulaS;
                                cellValue.strVal = s;
                            }
                            break;
                    }
                }
                catch
                {
                    SetError(ErrorNo.InvalidParameter);
                }
            }
            else
            {
                // With no answer, the cell is a numeric-result formula flagged with isNonValueTag,
                // and dblVal is left unset.
                cellValue.valueType = XlsxCellValueType.FormulaV;
                cellValue.isNonValueTag = true;
            }

            // Each pass handles one position segment. CellToPosition returns the rest of the
            // position string through restPosString, and the loop repeats until that is empty or
            // an error is recorded.
            do
            {
                if (!string.IsNullOrEmpty(restPosString)) posString = restPosString;

                // CellToPosition parses the segment into a rectangle and may also return a
                // variable name instead of a plain address. X and Y are the start column and row,
                // and Width and Height are the end column and row, or -1 for a single cell.
                Rectangle rect = CellToPosition(xlsxBookInfo.xlsxBookData, posString, ref restPosString, ref varString);
                if (!string.IsNullOrEmpty(varString))
                {
                    // Variable-named positions cannot be used when streamMode is RandomAccess;
                    // this returns at once with VariableModeError.
                    if (streamMode == StreamMode.RandomAccess)
                    {
                        SetError(ErrorNo.VariableModeError);
                        return;
                    }

                    int sameVarCell = -1;
                    int count = -1;
                    // Looks up the variable's definitions. On success, sameVarCell is the first
                    // definition index and count is how many consecutive definitions share the
                    // name.
                    isVarDefCell = xlsxBookInfo.xlsxSheetData.GetVarIndexPosition(varString, ref sameVarCell, ref count);
                    if (isVarDefCell)
                    {
                        for (int i = 0; i < count; i++)
                        {
                            XlsxVarNameDef val = xlsxBookInfo.xlsxSheetData.GetVarNameDef(sameVarCell + i);
                            // Only definitions that are not text boxes are written. Each is
                            // written at its own sx/sy plus the parsed rectangle's X/Y, and the
                            // first failed write stops the loop and marks the variable as
                            // unresolved.
                            if ((val.txtBoxId == 0) || (val.txBody == null))
                            {
                                if (!(isVarDefCell = xlsxBookInfo.xlsxSheetData.WriteValue(val.sx + rect.X, val.sy + rect.Y, cellValue))) break;
                            }
                        }
                    }

                    if (!isVarDefCell)
                    {
                        errNo = ErrorNo.NoPositionVar;
                    }

                    // Clears the variable name so that the next segment is parsed fresh.
                    varString = "";
                }
                else
                {
                    // Unlike variable failures, a bad address returns immediately, so segments
                    // already written by earlier passes stay written.
                    if ((rect.X == -1) || (rect.Y == -1) || (rect.X > _MAX_COLUMN) || (rect.Y > _MAX_ROW))
                    {
                        SetError(ErrorNo.ParsePositionError);
                        return;
                    }

                    // Fills the inclusive range row by row. For X=1, Y=2, Width=3, Height=-1, the
                    // cells written are (1,2), (2,2) and (3,2).
                    for (int y = rect.Y; y <= ((rect.Height == -1) ? rect.Y : rect.Height); y++)
                    {
                        for (int x = rect.X; x <= ((rect.Width == -1) ? rect.X : rect.Width); x++)
                        {
                            // A failed write is recorded as OutOfMemory and breaks out of both
                            // loops, which also ends the outer do-while.
                            if (!xlsxBookInfo.xlsxSheetData.WriteValue(x, y, cellValue))
                            {
                                errNo = ErrorNo.OutOfMemory;
                                break;
                            }
                        }
                        if (errNo != ErrorNo.Ok) break;
                    }
                }

            } while (!string.IsNullOrEmpty(restPosString) && (errNo == ErrorNo.Ok));

            // Records the final status, which is Ok when every segment was written.
            SetError(errNo);
        }

        /// <summary>
        /// Draw a right line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineRight(BorderStyle borderStyle, xlColor borderColor)
        {
            if (!IsValid()) return;

            // The palette overloads OR a fixed flag into the high bits of the color index. The
            // Color overloads keep only the low 24 RGB bits, so both forms reach WriteLine as one
            // int with different high bits.
            WriteLine(CellStyles.LineRight, borderStyle, (int)borderColor | unchecked((int)0x70000000));
        }

        /// <summary>
        /// Draw a right line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineRight(BorderStyle borderStyle, Color borderColor)
        {
            if (!IsValid()) return;

            // ToArgb packs alpha into the top byte; masking with 0xFFFFFF drops it, so opaque and
            // transparent colors with the same RGB give the same value.
            WriteLine(CellStyles.LineRight, borderStyle, borderColor.ToArgb() & 0xFFFFFF);
        }

        /// <summary>
        /// Draw a left line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineLeft(BorderStyle borderStyle, xlColor borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineLeft, borderStyle, (int)borderColor | unchecked((int)0x70000000));
        }

        /// <summary>
        /// Draw a left line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineLeft(BorderStyle borderStyle, Color borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineLeft, borderStyle, borderColor.ToArgb() & 0xFFFFFF);
        }

        /// <summary>
        /// Draw a top line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineTop(BorderStyle borderStyle, xlColor borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineTop, borderStyle, (int)borderColor | unchecked((int)0x70000000));
        }

        /// <summary>
        /// Draw a top line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineTop(BorderStyle borderStyle, Color borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineTop, borderStyle, borderColor.ToArgb() & 0xFFFFFF);
        }

        /// <summary>
        /// Draw a bottom line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineBottom(BorderStyle borderStyle, xlColor borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineBottom, borderStyle, (int)borderColor | unchecked((int)0x70000000));
        }

        /// <summary>
        /// Draw a bottom line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineBottom(BorderStyle borderStyle, System.Drawing.Color borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineBottom, borderStyle, borderColor.ToArgb() & 0xFFFFFF);
        }

        /// <summary>
        /// Draw a right-up line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineRightUp(BorderStyle borderStyle, xlColor borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineRightUp, borderStyle, (int)borderColor | unchecked((int)0x70000000));
        }

        /// <summary>
        /// Draw a right-up line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>		
        public void LineRightUp(BorderStyle borderStyle, Color borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineRightUp, borderStyle, borderColor.ToArgb() & 0xFFFFFF);
        }

        /// <summary>
        /// Draw a left-up line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>	
        public void LineLeftUp(BorderStyle borderStyle, xlColor borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineLeftUp, borderStyle, (int)borderColor | unchecked((int)0x70000000));
        }

        /// <summary>
        /// Draw a left-up line from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="borderColor">Color</param>	
        public void LineLeftUp(BorderStyle borderStyle, Color borderColor)
        {
            if (!IsValid()) return;

            WriteLine(CellStyles.LineLeftUp, borderStyle, borderColor.ToArgb() & 0xFFFFFF);
        }

        /// <summary>
        /// Draw a box from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="boxType">Lined style(box, double line)</param>
        /// <param name="borderColor">Color</param>
        public void Box(BorderStyle borderStyle, BoxType boxType, xlColor borderColor)
        {
            // Box passes straight through to WriteBox, using the same palette-flag encoding as the
            // Line methods.
            WriteBox(borderStyle, boxType, (int)borderColor | unchecked((int)0x70000000));
        }

        /// <summary>
        /// Draw a box from the position
        /// </summary>
        /// <param name="borderStyle">Border style</param>
        /// <param name="boxType">Lined style(box, double line)</param>
        /// <param name="borderColor">Color</param>
        public void Box(BorderStyle borderStyle, BoxType boxType, Color borderColor)
        {
            // Uses the same RGB masking as the Color overloads of the Line methods.
            WriteBox(borderStyle, boxType, borderColor.ToArgb() & 0xFFFFFF);
        }

        /// <summary>
        /// Returns 0 both when there are no merged ranges and when the object or sheet is not
        /// ready; only the latter records an error.
        /// </summary>
        public int GetMergeCellCount()
        {
            if (!IsValid()) return 0;
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return 0;
            }

            return xlsxBookInfo.xlsxSheetData.GetMergeCellCount();
        }

        /// <summary>
        /// Builds one Rectangle per merged range, or returns null when there are none.
        /// </summary>
        public Rectangle[] GetMergeCellScope()
        {
            if (!IsValid()) return null;
            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return null;
            }

            int cnt = GetMergeCellCount();
            if (cnt == 0) return null;

            List<Rectangle> list = new List<Rectangle>();

            for (int i = 0; i < cnt; i++)
            {
                int sx = -1;
                int sy = -1;
                int ex = -1;
                int ey = -1;

                xlsxBookInfo.xlsxSheetData.GetMergeCell(i, ref sx, ref sy, ref ex, ref ey);

                // Width and Height receive the end column and row, not sizes, matching the
                // end-coordinate convention used by Func2's range loop.
                Rectangle rect = new Rectangle(sx, sy, ex, ey);
                list.Add(rect);
            }

            return list.ToArray();
        }

        /// <summary>
        /// Adds a picture from a file at the current cell scope, optionally on another sheet and
        /// with a unique name.
        /// </summary>
        public void AddImage(string fileName, int sxOffset, int syOffset, int exOffset, int eyOffset, int width, int height, DrawValue drawValue, int rowOffset, int sheetNo, string imageName)
        {
            if (!IsValid()) return;
            if (string.IsNullOrEmpty(fileName)) return;

            XlsxSheetData xlsxSheetData = null;
            // A sheetNo from 1 up to one less than the sheet count selects that sheet. Zero,
            // negative or out-of-range numbers fall back to the current sheet.
            if ((sheetNo > 0) && (sheetNo < xlsxBookInfo.xlsxBookData.GetSheetCount()))
            {
                xlsxSheetData = xlsxBookInfo.xlsxBookData.sheetDataList[sheetNo];
            }
            else
            {
                xlsxSheetData = xlsxBookInfo.xlsxSheetData;
            }

            if (xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            // The file must exist now; only its path is stored in the drawing object.
            if (!File.Exists(fileName))
            {
                SetError(ErrorNo.FileNotFound);
                return;
            }

            // GetCellScope must give both start and end coordinates, so a scope with any value at
            // -1 is rejected.
            Rectangle rect = GetCellScope();
            if ((rect.X == -1) || (rect.Y == -1) || (rect.Width == -1) || (rect.Height == -1))
            {
                SetError(ErrorNo.ParsePositionError);
                return;
            }

            XlsxDrawValue drawObj = new XlsxDrawValue();
            if (!string.IsNullOrEmpty(imageName))
            {
                // A name that CheckImageName reports is rejected with DrawError, so that named
                // images can later be found by DeleteImage.
                if (xlsxSheetData.CheckImageName(imageName))
                {
                    SetError(ErrorNo.DrawError);
                    return;
                }
                drawObj.name = imageName;
            }

            // Formats the low 24 bits as six uppercase hex digits. For example, lineColor
            // 0x12FF00AB becomes "FF00AB", and 0xFF becomes "0000FF".
            string color = string.Format("{0,0:X6}", drawValue.lineColor & 0xFFFFFF);
            drawObj.ln.solidFill.srgbClr_val = color;
            drawObj.ln.w = drawValue.lineWeight;
            // The low nibble of lineStyle, minus one, indexes the dash name, and the bits above it
            // go to cmpd. For example, lineStyle 0x12 gives dash index 1 and cmpd 1.
            drawObj.ln.prstDash = ST_PresetLineDashValues.GetName((drawValue.lineStyle & 0x0F) - 1);
            drawObj.ln.cmpd = drawValue.lineStyle >> 4;
            drawObj.ln.isNoFill = drawValue.islnNoFill;

            // SetShapePosition turns the cell scope and pixel offsets or sizes into from/to
            // anchors. The row offset is added only after it succeeds, so both anchors move
            // together.
            if (!SetShapePosition(xlsxSheetData, ref drawObj, rect, sxOffset, syOffset, exOffset, eyOffset, width, height))
            {
                SetError(ErrorNo.DrawError);
                return;
            }
            drawObj.from.row += rowOffset;
            drawObj.to.row += rowOffset;

            // Pictures are always registered with the "rect" preset geometry and the Picture draw
            // type.
            drawObj.ShapeType = ST_ShapeType.GetIndex("rect");
            drawObj.DrawType = XlsxDrawType.Picture;
            drawObj.fileName = fileName;
            // The -1 argument is passed through to CreateDrawData unchanged, as in every drawing
            // method here.
            xlsxSheetData.CreateDrawData(drawObj, -1);
        }

        public string[] ImageNames()
        {
            if (!IsValid()) return null;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return null;
            }

            // Returns whatever name list the sheet data produces, or null when the object or sheet
            // is not ready.
            return xlsxBookInfo.xlsxSheetData.ImageNames();
        }

        public void DeleteImage(string name)
        {
            if (!IsValid()) return;
            if (string.IsNullOrEmpty(name)) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            ErrorNo err = ErrorNo.Ok;
            // Reports ImageNameNotFound when the sheet data cannot delete the name; otherwise
            // SetError receives Ok.
            if (!xlsxBookInfo.xlsxSheetData.DeleteImage(name))
            {
                err = ErrorNo.ImageNameNotFound;
            }

            SetError(err);
        }

        /// <summary>
        /// Create line on formula pane
        /// </summary>
        /// <param name="shapeType">Draw type</param>
        /// <param name="sxOffset">x-offset pixel of upper-left corner</param>
        /// <param name="syOffset">y-offset pixel of upper-left corner</param>
        /// <param name="exOffset">x-offset pixel of lower-right corner</param>
        /// <param name="eyOffset">y-offset pixel of lower-right corner</param>
        /// <param name="width">Width pixel length</param>
        /// <param name="height">Height pixel length</param>
        /// <param name="drawValue">AddLine class</param>
        /// <param name="rowOffset">Row moved</param>
        public void AddLine(int shapeType, int sxOffset, int syOffset, int exOffset, int eyOffset, int width, int height, DrawValue drawValue, int rowOffset)
        {
            // Adds a line shape with optional arrow heads at the current cell scope.
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            Rectangle rect = GetCellScope();
            // Requires a full start-and-end scope, as AddImage does.
            if ((rect.X == -1) || (rect.Y == -1) || (rect.Width == -1) || (rect.Height == -1))
            {
                SetError(ErrorNo.ParsePositionError);
                return;
            }

            XlsxDrawValue obj = new XlsxDrawValue();
            string color = string.Format("{0,0:X6}", drawValue.lineColor & 0xFFFFFF);    // Need 3 byte acquisition
            obj.ln.solidFill.srgbClr_val = color;
            obj.ln.w = drawValue.lineWeight;
            // Uses the same nibble split of lineStyle as AddImage.
            obj.ln.prstDash = ST_PresetLineDashValues.GetName((drawValue.lineStyle & 0x0F) - 1); ;
            obj.ln.cmpd = drawValue.lineStyle >> 4;
            obj.ln.isNoFill = drawValue.islnNoFill;

            // Each arrow byte packs three fields: bits 0-3 give the end type, bits 6-7 the length
            // and bits 4-5 the width. For example, arrowTypeS 0x52 gives type 2, length 1 and
            // width 1.
            obj.ln.headEnd_type = ST_LineEndTypes.GetName(drawValue.arrowTypeS & 0x0F);
            obj.ln.headEnd_len = ST_LineEndSizes.GetName((drawValue.arrowTypeS & 0xC0) >> 6);
            obj.ln.headEnd_w = ST_LineEndSizes.GetName((drawValue.arrowTypeS & 0x30) >> 4);
            // arrowTypeE is decoded the same way, for the tail end of the line.
            obj.ln.tailEnd_type = ST_LineEndTypes.GetName(drawValue.arrowTypeE & 0x0F);
            obj.ln.tailEnd_len = ST_LineEndSizes.GetName((drawValue.arrowTypeE & 0xC0) >> 6);
            obj.ln.tailEnd_w = ST_LineEndSizes.GetName((drawValue.arrowTypeE & 0x30) >> 4);

            if (!SetShapePosition(xlsxBookInfo.xlsxSheetData, ref obj, rect, sxOffset, syOffset, exOffset, eyOffset, width, height))
            {
                SetError(ErrorNo.DrawError);
                return;
            }
            obj.from.row += rowOffset;
            obj.to.row += rowOffset;
            // The caller's shapeType is stored as given; it is not validated here.
            obj.ShapeType = shapeType;
            obj.DrawType = XlsxDrawType.Shape;
            xlsxBookInfo.xlsxSheetData.CreateDrawData(obj, -1);
        }

        /// <summary>
        /// Create shape on formula pane		
        /// </summary>
        /// <param name="shapeType">Draw type</param>
        /// <param name="sxOffset">x-offset pixel of upper-left corner</param>
        /// <param name="syOffset">y-offset pixel of upper-left corner</param>
        /// <param name="exOffset">x-offset pixel of lower-right corner</param>
        /// <param name="eyOffset">y-offset pixel of lower-right corner</param>
        /// <param name="width">Width pixel length</param>
        /// <param name="height">Height pixel length</param>
        /// <param name="drawValue">AddShape class</param>
        /// <param name="rowOffset">Row moved</param>
        public void AddShape(int shapeType, int sxOffset, int syOffset, int exOffset, int eyOffset, int width, int height, DrawValue drawValue, int rowOffset)
        {
            // Like AddLine, but without arrows and with a fill color for the shape body.
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            Rectangle rect = GetCellScope();
            if ((rect.X == -1) || (rect.Y == -1) || (rect.Width == -1) || (rect.Height == -1))
            {
                SetError(ErrorNo.ParsePositionError);
                return;
            }

            XlsxDrawValue obj = new XlsxDrawValue();
            string color = string.Format("{0,0:X6}", drawValue.lineColor & 0xFFFFFF);    // Need 3 byte acquisition
            obj.ln.solidFill.srgbClr_val = color;
            obj.ln.w = drawValue.lineWeight;
            obj.ln.prstDash = ST_PresetLineDashValues.GetName((drawValue.lineStyle & 0x0F) - 1); ;
            obj.ln.cmpd = drawValue.lineStyle >> 4;
            obj.ln.isNoFill = drawValue.islnNoFill;

            // The fill color uses the same six-digit hex masking as the line color; isNoFill is
            // copied separately and is not derived from the color.
            color = string.Format("{0,0:X6}", drawValue.fillColor & 0xFFFFFF);    // Need 3 byte acquisition
            obj.solidFill.srgbClr_val = color;
            obj.isNoFill = drawValue.isNoFill;

            if (!SetShapePosition(xlsxBookInfo.xlsxSheetData, ref obj, rect, sxOffset, syOffset, exOffset, eyOffset, width, height))
            {
                SetError(ErrorNo.DrawError);
                return;
            }
            obj.from.row += rowOffset;
            obj.to.row += rowOffset;
            obj.ShapeType = shapeType;
            obj.DrawType = XlsxDrawType.Shape;
            xlsxBookInfo.xlsxSheetData.CreateDrawData(obj, -1);
        }
        /// <summary>
        /// Create textbox on the formula pane
        /// </summary>
        /// <param name="shapeType">Draw type</param>
        /// <param name="text">String inputed in the textbox</param>
        /// <param name="sxOffset">x-offset pixel of upper-left corner</param>
        /// <param name="syOffset">y-offset pixel of upper-left corner</param>
        /// <param name="exOffset">x-offset pixel of lower-right corner</param>
        /// <param name="eyOffset">y-offset pixel of lower-right corner</param>
        /// <param name="width">Width pixel length</param>
        /// <param name="height">Height pixel length</param>
        /// <param name="drawValue">AddTextBox class</param>
        /// <param name="rowOffset">Row moved</param>
        public void AddTextBox(int shapeType, string text, int sxOffset, int syOffset, int exOffset, int eyOffset, int width, int height, DrawValue drawValue, int rowOffset)
        {
            // Builds a text-box shape. Line and fill are set as in AddShape, and then font, text
            // and layout are placed in txBody.
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            Rectangle rect = GetCellScope();
            if ((rect.X == -1) || (rect.Y == -1) || (rect.Width == -1) || (rect.Height == -1))
            {
                SetError(ErrorNo.ParsePositionError);
                return;
            }

            XlsxDrawValue obj = new XlsxDrawValue();
            string color = string.Format("{0,0:X6}", drawValue.lineColor & 0xFFFFFF);    // Need 3 byte acquisition
            obj.ln.solidFill.srgbClr_val = color;
            obj.ln.w = drawValue.lineWeight;
            obj.ln.prstDash = ST_PresetLineDashValues.GetName((drawValue.lineStyle & 0x0F) - 1); ;
            obj.ln.cmpd = drawValue.lineStyle >> 4;
            obj.ln.isNoFill = drawValue.islnNoFill;

            color = string.Format("{0,0:X6}", drawValue.fillColor & 0xFFFFFF);    // Need 3 byte acquisition
            obj.solidFill.srgbClr_val = color;
            obj.isNoFill = drawValue.isNoFill;

            // The typeface is applied to both the latin and east-asian font slots, with fixed
            // charset and pitchFamily values, only when a font name is given.
            if (!string.IsNullOrEmpty(drawValue.fontName))
            {
                obj.txBody.writeStringData.latin.typeface = drawValue.fontName;
                obj.txBody.writeStringData.latin.charset = -128;
                obj.txBody.writeStringData.latin.pitchFamily = 65;
                obj.txBody.writeStringData.ea.typeface = drawValue.fontName;
                obj.txBody.writeStringData.ea.charset = -128;
                obj.txBody.writeStringData.ea.pitchFamily = 65;
            }
            // The point size is set even when no font name is given.
            obj.txBody.writeStringData.sz = drawValue.fontPoint;

            color = string.Format("{0,0:X6}", drawValue.fontColor & 0xFFFFFF);    // Need 3 byte acquisition
            obj.txBody.writeStringData.rPr_solidFill.srgbClr_val = color;

            // fontStyle bit 0 sets bold and bit 1 sets italic; other bits are ignored here.
            if ((drawValue.fontStyle & 0x01) != 0)
                obj.txBody.writeStringData.b = 1;
            if ((drawValue.fontStyle & 0x02) != 0)
                obj.txBody.writeStringData.i = 1;

            // The underline value is taken from ST_CompoundLine.GetName indexed by fontULine.
            obj.txBody.writeStringData.u = ST_CompoundLine.GetName(drawValue.fontULine);
            // Empty or null text leaves t unset, so the box is created without text.
            if (!string.IsNullOrEmpty(text)) obj.txBody.writeStringData.t = text;
            obj.txBody.vert = drawValue.textVertical;

            obj.txBody.anchor = drawValue.textAnchor;
            obj.txBody.writeStringData.align = ST_TextAlignType.GetName(drawValue.textAlign);

            if (!SetShapePosition(xlsxBookInfo.xlsxSheetData, ref obj, rect, sxOffset, syOffset, exOffset, eyOffset, width, height))
            {
                SetError(ErrorNo.DrawError);
                return;
            }
            obj.from.row += rowOffset;
            obj.to.row += rowOffset;
            // isTextBox marks this shape for text-box handling, which separates it from shapes
            // made by AddShape.
            obj.isTextBox = true;
            obj.ShapeType = shapeType;
            obj.DrawType = XlsxDrawType.Shape;
            xlsxBookInfo.xlsxSheetData.CreateDrawData(obj, -1);
        }

        /// <summary>
        /// Acquisition of the XF number of designated position cell attribute information
        /// </summary>
        /// <param name="xfno">XF number</param>
        /// <param name="attr">Cell attributes</param>
        public void GetAttr(int xfno, ref CellAttrInfo attr)
        {
            // Fills a CellAttrInfo from the book's XF record at xfno. When the object is invalid
            // or the XF does not exist, it returns without touching attr.
            if (!IsValid()) return;

            CT_xf xf = xlsxBookInfo.xlsxBookData.GetXf(xfno);
            if (xf == null) return;

            XFKey key = xf.xfKey;

            // Non-zero horizontal alignment is shifted down by one, and zero stays zero. For
            // example, stored 3 becomes 2, and 1 and 0 both become 0.
            attr.alc = (key.alignmentKey.horizontal == 0) ? (short)key.alignmentKey.horizontal : (short)(key.alignmentKey.horizontal - 1);
            attr.fWrap = (short)key.alignmentKey.wrapText;
            // alcO is 1 only for the textRotation value 0xFF; trot still receives the raw
            // rotation.
            attr.alcO = (key.alignmentKey.textRotation == 0xFF) ? (short)1 : (short)0;
            attr.trot = (short)key.alignmentKey.textRotation;
            // Vertical alignment 0 maps to 2; any other value is shifted down by one. For example,
            // stored 1 becomes 0.
            attr.alcV = (key.alignmentKey.vertical == 0) ? (short)2 : (short)(key.alignmentKey.vertical - 1);
            attr.fMergeCell = (short)key.alignmentKey.mergeCell;

            attr.ifmt = (short)key.numFmtId;
            attr.ifnt = (short)key.fontId;

            FillKey fillKey = xlsxBookInfo.xlsxBookData.GetFill(key.fillId).fillKey;
            // The fill pattern is shifted down by one. When the result is 1, the colors are read
            // with the opposite flag and then swapped, so icvBack ends up holding the foreground
            // entry and icvFore the background entry.
            attr.fls = (short)(fillKey.attr.patternType - 1);
            attr.icvBack = (int)GetColor(fillKey.attr.bgcol, (attr.fls != 1));
            attr.icvFore = (int)GetColor(fillKey.attr.fgcol, (attr.fls == 1));

            if (attr.fls == 1)
            {
                int temp = attr.icvBack;
                attr.icvBack = attr.icvFore;
                attr.icvFore = temp;
            }

            attr.fShrinkToFit = (short)key.alignmentKey.shrinkToFit;

            // Protection attributes that are present and valid are read as true for "1" or "true"
            // and false for anything else.
            if (xf.protection != null)
            {
                if (XlsxBaseAttr.IsValid(xf.protection.hidden))
                    attr.fHidden = (short)((xf.protection.hidden.value == "1" || xf.protection.hidden.value == "true") ? 1 : 0);

                if (XlsxBaseAttr.IsValid(xf.protection.locked))
                    attr.fLocked = (short)((xf.protection.locked.value == "1" || xf.protection.locked.value == "true") ? 1 : 0);
            }

            attr.cIndent = (short)key.alignmentKey.indent;

            // Each border side takes its color from GetColor and its style number shifted down by
            // one. A side stored as style 0 therefore reads as -1.
            BorderKey bdKey = xlsxBookInfo.xlsxBookData.GetBorder(key.borderId).borderKey;
            attr.icvLeft = (int)GetColor(bdKey.pos[(int)ST_BorderType.BOT_left].col, false);
            attr.dgLeft = (short)(bdKey.pos[(int)ST_BorderType.BOT_left].styleNo - 1);

            attr.icvTop = (int)GetColor(bdKey.pos[(int)ST_BorderType.BOT_top].col, false);
            attr.dgTop = (short)(bdKey.pos[(int)ST_BorderType.BOT_top].styleNo - 1);

            attr.icvRight = (int)GetColor(bdKey.pos[(int)ST_BorderType.BOT_right].col, false);
            attr.dgRight = (short)(bdKey.pos[(int)ST_BorderType.BOT_right].styleNo - 1);

            attr.icvBottom = (int)GetColor(bdKey.pos[(int)ST_BorderType.BOT_bottom].col, false);
            attr.dgBottom = (short)(bdKey.pos[(int)ST_BorderType.BOT_bottom].styleNo - 1);

            attr.icvDiag = (int)GetColor(bdKey.pos[(int)ST_BorderType.BOT_diagonal].col, false);
            attr.dgDiag = (short)(bdKey.pos[(int)ST_BorderType.BOT_diagonal].styleNo - 1);
            // grbitDiag receives the border's diagonal value unchanged.
            attr.grbitDiag = (short)bdKey.diagonal;

            // fLocked and fHidden are assigned from the XF key's protection values as the last
            // step.
            attr.fLocked = (short)key.protectionKey.locked;
            attr.fHidden = (short)key.protectionKey.hidden;
        }

        /// <summary>
        /// Getting size, magnifications, paper orientation, print resolution from the PrintSetup record
        /// </summary>
        /// <param name="paperSize">paper size</param>
        /// <param name="scale">magnifications(percent)</param>
        /// <param name="orientation">1:portrait, 2:landscape</param>
        /// <param name="resolution">print resolution</param>
        public void GetPageMode2(ref int paperSize, ref int scale, ref int orientation, ref int resolution)
        {
            // Reads page setup with fallbacks. A value of -1 from GetPageSetup becomes paperSize
            // 9, scale 100 or orientation 2.
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            // blackmono is requested from GetPageSetup but not returned to the caller.
            int blackmono = -1;
            xlsxBookInfo.xlsxSheetData.GetPageSetup(ref paperSize, ref scale, ref orientation, ref blackmono);
            if (paperSize == -1) paperSize = 9;
            if (scale == -1) scale = 100;
            if (orientation == -1) orientation = 2;

            XlsxPrinterSettingsBin pBin = new XlsxPrinterSettingsBin();
            xlsxBookInfo.xlsxSheetData.GetPrinterSettingsBin(ref pBin);

            // Resolution comes from the stored printer settings blob, read as a 16-bit value at
            // byte 90 in the machine's byte order. With no blob, resolution keeps the caller's
            // value.
            if (pBin.size != 0)
            {
                byte[] bin = new byte[2];
                Array.Copy(pBin.data, 90, bin, 0, bin.Length);
                resolution = BitConverter.ToInt16(bin, 0);
            }
        }


        /// <summary>
        /// Reads the paper height, width and name from the printer settings blob. With no blob, all
        /// three keep the caller's values.
        /// </summary>
        public void GetPaperSize(ref int height, ref int width, ref string paperName)
        {
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            XlsxPrinterSettingsBin pBin = new XlsxPrinterSettingsBin();
            xlsxBookInfo.xlsxSheetData.GetPrinterSettingsBin(ref pBin);

            if (pBin.size != 0)
            {
                byte[] bin = new byte[2];
                // Height and width are 16-bit values at bytes 80 and 82 of the blob, read in the
                // machine's byte order.
                Array.Copy(pBin.data, 80, bin, 0, bin.Length);
                height = BitConverter.ToInt16(bin, 0);

                bin = new byte[2];
                Array.Copy(pBin.data, 82, bin, 0, bin.Length);
                width = BitConverter.ToInt16(bin, 0);

                // When the pair is exactly 2970 by 2100, both are reported as 0.
                if ((height == 2970) && (width == 2100))
                {
                    height = 0;
                    width = 0;
                }

                bin = new byte[64];
                // The name is a 64-byte, 32-character UTF-16 field starting at byte 102.
                Array.Copy(pBin.data, 102, bin, 0, bin.Length);

                paperName = UnicodeEncoding.Unicode.GetString(bin);
                // Cuts the name at its first NUL. A name that starts with NUL becomes "". For
                // example, "Custom" followed by zeros gives "Custom".
                if (paperName.IndexOf('\x0') > 0)
                {
                    paperName = paperName.Substring(0, paperName.IndexOf('\x0'));
                }
                else if ((!string.IsNullOrEmpty(paperName)) && (paperName[0] == '\0'))
                {
                    paperName = "";
                }
            }
        }

        /// <summary>
        /// Getting margin from the Margin record
        /// </summary>
        /// <param name="margin">Rectangle class. It is used width, height only</param>
        /// <param name="header">Size of header</param>
        /// <param name="footer">Size of footer</param>
        public void GetMargin(ref Rectangle margin, ref short header, ref short footer)
        {
            // Returns margins in millimetres. margin.X is left, Y is top, Width is right and
            // Height is bottom.
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            double left = 0.0;
            double right = 0.0;
            double top = 0.0;
            double bottom = 0.0;
            double headerf = 0.0;
            double footerf = 0.0;
            xlsxBookInfo.xlsxSheetData.GetPageMargins(ref left, ref right, ref top, ref bottom, ref headerf, ref footerf);

            // Values are truncated, not rounded. For example, 0.75 inch gives 19.05 mm, stored as
            // 19.
            margin.X = (int)(left * 25.4);           // inch to mm
            margin.Y = (int)(top * 25.4);
            margin.Width = (int)(right * 25.4);
            margin.Height = (int)(bottom * 25.4);

            // Header and footer distances are converted the same way and narrowed to short.
            header = (short)(headerf * 25.4);
            footer = (short)(footerf * 25.4);
        }

        /// <summary>
        /// Get header and footer character string
        /// </summary>
        /// <param name="header">Header</param>
        /// <param name="footer">Footer</param>
        public void GetHeaderFooter2(ref string header, ref string footer)
        {
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            // Index 0 is passed to both getters, and the two strings replace the caller's values.
            header = xlsxBookInfo.xlsxSheetData.GetHeaderString(0);
            footer = xlsxBookInfo.xlsxSheetData.GetFooterString(0);
        }

        /// <summary>
        /// Acquisition of cell information in position(x,y) after offset
        /// </summary>
        /// <param name="x">Position x</param>
        /// <param name="y">Position y</param>
        /// <param name="xfno">XF number</param>
        /// <param name="stringData">When it is a character string, it is set. "" except for a character string</param>
        /// <param name="dataType">XlsxDataType value</param>
        /// <param name="dbldata">When it is real number, it is set</param>
        /// <param name="intData">When it is an integer, it is set</param>
        /// <param name="formula">When it is a formula, it is set. "" except for formula</param>
        /// <param name="offset">Offset</param>
        /// <param name="nextOffset">The offset of the next</param>
        public void GetReadBin(ref int x, ref int y, ref int xfno, ref string stringData, ref int dataType, ref double dbldata, ref int intData, ref string formula, int offset, ref int nextOffset)
        {
            // Iterates the sheet's cells one per call. The caller passes offset 0 on the first
            // call, then keeps calling until nextOffset becomes -1.
            if (!IsValid()) return;

            if (xlsxBookInfo.xlsxSheetData == null)
            {
                SetError(ErrorNo.SheetNoInitialize);
                return;
            }

            // Offset 0 rewinds the sheet's cursor with top() and marks iteration as started.
            if (offset == 0)
            {
                xlsxBookInfo.xlsxSheetData.top();
                nextOffset = 1;
            }

            CT_row row = new CT_row();          // dummy
            CT_c c = new CT_c();
            // next() receives x and y as the starting coordinates. On success it overwrites them
            // with the found cell's column and row, which are copied back to the caller.
            int sx = x;
            int sy = y;
            if (xlsxBookInfo.xlsxSheetData.next(ref sx, ref sy, ref row, ref c))
            {
                XlsxCellValue val = new XlsxCellValue();
                c.GetCellValue(ref val);

                // Only the outputs that fit the cell's type are written; the others keep whatever
                // the caller passed in. In every branch, xfno -1 is reported as 0.
                switch (val.valueType)
                {
                    // A cell that holds only a style is reported as blank.
                    case XlsxCellValueType.XFNO:
                        dataType = XlsxDataType.XLS_TYPE_BLANK;
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;

                    case XlsxCellValueType.Long:
                        dataType = XlsxDataType.XLS_TYPE_INTEGER;
                        intData = val.lVal;
                        // Cached numeric results of formulas also carry the formula text in s,
                        // which is passed on when present.
                        if (!string.IsNullOrEmpty(val.s)) formula = val.s;
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;

                    case XlsxCellValueType.Double:
                        dataType = XlsxDataType.XLS_TYPE_DOUBLE;
                        dbldata = val.dblVal;
                        if (!string.IsNullOrEmpty(val.s)) formula = val.s;
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;

                    case XlsxCellValueType.Boolean:
                        dataType = XlsxDataType.XLS_TYPE_INTEGER;
                        // Booleans are reported as integers 1 or 0.
                        intData = val.bVal ? 1 : 0;
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;

                    case XlsxCellValueType.String:
                        dataType = XlsxDataType.XLS_TYPE_STRING;
                        stringData = val.s;
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;

                    case XlsxCellValueType.FormulaS:
                        dataType = XlsxDataType.XLS_TYPE_STRING;
                        // For string-result formulas, the cached text is in strVal and the formula
                        // is in s.
                        stringData = val.strVal;
                        if (!string.IsNullOrEmpty(val.s)) formula = val.s;
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;

                    case XlsxCellValueType.FormulaV:
                        dataType = XlsxDataType.XLS_TYPE_DOUBLE;
                        dbldata = val.dblVal;
                        // For numeric-result formulas, both the number and strVal are passed out,
                        // but the formula text is not.
                        stringData = val.strVal;
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;

                    case XlsxCellValueType.DateString:
                        dataType = XlsxDataType.XLS_TYPE_DOUBLE;
                        // Date strings are parsed with Convert.ToDateTime and returned as OLE
                        // Automation serial numbers.
                        DateTime date = Convert.ToDateTime(val.s);
                        dbldata = date.ToOADate();
                        xfno = (val.xfno == -1) ? 0 : val.xfno;
                        break;
                }
                x = sx;
                y = sy;
            }
            else
            {
                // When next() finds no more cells, nextOffset -1 signals the end. x, y and the
                // value outputs are left unchanged.
                nextOffset = -1;
            }
        }

        /// <summary>
        /// A custom number format registered in the book takes precedence. Otherwise ids from 1 to
        /// _MAX_BUILTINFMT map to built-in format strings, and any other id gives "".
        /// </summary>
        public string GetFormat(int fmtNo)
        {
            if (!IsValid()) return "";

            CT_numFmt numFmt = xlsxBookInfo.xlsxBookData.GetNumFmtId(fmtNo);
            string fmt = "";

            if ((numFmt == null) && (fmtNo > 0) && (fmtNo <= _MAX_BUILTINFMT))
            {
                fmt = CT_numFmt.GetBuiltinNumFmt(fmtNo);
            }
            else if (numFmt != null)
            {
                fmt = numFmt.numFmtKey.formatCode;
            }

            return fmt;
        }

        public string GetFormat(int x, int y)
        {
            if (!IsValid()) return "";

            // Looks up the cell at (x, y). A missing cell, or an XF id with no record, gives "".
            CT_c cell = xlsxBookInfo.xlsxSheetData.worksheet.sheetData.SelectCell(x, y);
            if (cell == null) return "";

            XlsxCellValue val = new XlsxCellValue();
            cell.GetCellValue(ref val);

            CT_xf xf = xlsxBookInfo.xlsxBookData.GetXf(val.xfno);
            if (xf == null) return "";

            XFKey key = xf.xfKey;
            // Resolves the number format through the cell's XF, using the same
            // custom-then-built-in order as GetFormat(int).
            CT_numFmt numFmt = xlsxBookInfo.xlsxBookData.GetNumFmtId(key.numFmtId);
            string fmt = "";

            if ((numFmt == null) && (key.numFmtId > 0) && (key.numFmtId <= _MAX_BUILTINFMT))
            {
                fmt = CT_numFmt.GetBuiltinNumFmt(key.numFmtId);
            }
            else if (numFmt != null)
            {
                fmt = numFmt.numFmtKey.formatCode;
            }

            return fmt;
        }
    }
}

/*
 * Parses one worksheet cell element from an XmlReader, turns it into in-memory cell state, and
 * writes that state back as typed values or a compact binary record. GetElementData reads the r, s
 * and t attributes and the v and f children. It works out the column and row, parses the style
 * index, and folds a short integer value into vMode/vValue. GetCellValue converts the state to an
 * XlsxCellValue, looking up shared strings in the book data and shared formulas in the sheet data.
 * WriteValue calls ClearCell to drop the old contents, then sets the style and value. Save and
 * Load/GetCell move a cell to and from the parent sheet data's searchStream, and CellIndexInfo
 * holds each record's position and length.
 */
using System;
using System.IO;
using System.Xml;
using System.Text;
using System.Globalization;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// c level
	/// </summary>
	internal class CT_c : XlsxBase
	{
		/// <summary>
		/// r holds the cell reference (e.g. "D2"), s the style index text and t the value type;
		/// each stays null when its attribute is absent.
		/// </summary>
		internal XlsxBaseAttr r = null, s = null, t = null;
		internal CT_v v = null;
		internal CT_f f = null;

		#region for GET-CELL, SET-CELL, LOAD/SAVE0
		/// <summary>
		/// ry/rx come from parsing r or from the owning row; internals is the style index parsed
		/// from s, and GetElementData sets it to -1 when s is absent.
		/// </summary>
		internal int ry = 0, rx = 0, internals = 0;
		/// <summary>
		/// A nonzero vMode means the value is kept in vValue rather than in a v child node; with t
		/// = "s", vValue is a shared-string index, otherwise it is the integer value itself.
		/// </summary>
		internal byte vMode = 0;
		internal int vValue = 0;
		#endregion
		public CT_c()
		{
		}
		/// <summary>
		/// Parsing happens right away, and parent must be a CT_row because GetElementData casts it
		/// to one.
		/// </summary>
		public CT_c(XmlReader reader, XlsxBase parent)
		{
			//
			// Constructor setup 
			//
			SetParent(parent, null);
			GetElementData(reader);
		}
		protected override void Dispose(bool disposing)
		{
			if (!disposed) {
				if (disposing) {
					//
					// 子クラスの implement があるならそれから処理
					//
					v = null;
					f = null;
                }
			}
			base.Dispose(disposing);
		}
		/// <summary>
		/// Reads the attributes, then fixes the position and style before reading children, so a
		/// value can be compacted at the end once all children are known.
		/// </summary>
		internal override bool GetElementData(XmlReader reader)
		{
			int i, cnt;

			SetOriginalNodeName(reader);

			if (reader.HasAttributes) {
				cnt = reader.AttributeCount;
				for (i = 0; i < cnt; i++) {
					reader.MoveToAttribute(i);
//	[OpenXmlExcel02].c
//		.attr1 - r;
					switch (reader.Name) {
					case "r":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r, reader);
						break;
//		.attr2 - s;
					case "s":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref s, reader);
						break;
//		.attr3 - t;
					case "t":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref t, reader);
						break;
					default:
						// Attributes other than r, s and t are recorded by name and value so they
						// are not lost.
						LearnAttribute(reader.Name, reader.Value);
						break;
					}
				}
				reader.MoveToElement();
			}

			//
			// docTmp CONV
			//
			int fmode = 0;
			// fmode is 0 without t, 1 when t's first character is 's', and 2 for any other t; only
			// fmode 0 or 1 allows the compact form below.
			if (XlsxBaseAttr.IsValid(this.t)) {
				if (this.t.value[0] == 's') {
					fmode = 1;// shared string
				} else {
					fmode = 2;// parse
				}
			}
			if (XlsxBaseAttr.IsValid(this.r)) {
				int v = 0;
				//
				// ADD-ON
				//
				XlsxShared.A1toXY(this.r.value, ref this.rx, ref this.ry, ref v);

                //
                // ADD
                //
                CT_row row = (CT_row)this.parent;
                row.defrx = rx;
            } else {
                // A cell without r takes its row from the parent row and the column after the
                // previous cell; e.g. if defrx is 3, this cell gets rx = 4 and defrx becomes 4.
                this.ry = ((CT_row)parent).ry;
				//
				// CELL-NO
				//
				CT_row row = (CT_row)this.parent;
				row.defrx = this.rx = ++row.defrx;
			}

			//
			// DEFAULT SET -> DEF->ADJ
			//
			if (XlsxBaseAttr.IsValid(s)) {
				// int.Parse throws if s is not an integer.
				this.internals = int.Parse(this.s.value);
			} else {
				this.internals = -1;
			}

			// Reads child elements until the first EndElement that the loop reaches; v and f are
			// stored in typed fields, and anything else is appended to the generic child list.
			if (!reader.IsEmptyElement) {
				while (reader.Read()) {
					if (reader.NodeType == XmlNodeType.EndElement) {
						break;
					} else if (reader.NodeType == XmlNodeType.Element) {
						switch (reader.Name) {
						case "v":
							GET_ELEMNTDATA_MACRO_CHILD_NODE(ref this.v, reader);
							break;
						case "f":
							GET_ELEMNTDATA_MACRO_CHILD_NODE(ref this.f, reader);
							break;
						default:
							AppendDefaultNodeList(reader);
							break;
						}
					}
				}
			}
#region Shrink

			// The value is compacted when t allows it, v is the only child and its text is under 9
			// characters with no '.' or 'E'. For example, "12345" becomes vMode 1 with vValue
			// 12345, while "3.5" keeps its v node. Eight characters always fit in an int, and text
			// that fails to parse leaves vValue at 0.
			if (fmode <= 1 && childNodeList.Count == 1 && v != null && v.nodeValue != null) {	// 全てを格納できるか
				int l = v.nodeValue.Length;
				if (l < 9 && (!v.nodeValue.Contains(".")) && (!v.nodeValue.Contains("E"))) {
					this.vMode = 1;
					int.TryParse(v.nodeValue, out this.vValue);
					childNodeList.Clear();
					v = null;
				}
			}
#endregion
			return true;
		}
		/// <summary>
		/// After base.Copy, each v or f entry in this cell's child list gets a new CT_v/CT_f built
		/// from it; CreateValue/CreateFunc(false) also point this.v/this.f at the new object
		/// without adding it to the list again.
		/// </summary>
		internal void Copy(CT_c cell)
		{
			base.Copy(cell);

			for (int index = 0; index < childNodeList.Count; index++) {
                XlsxBase xBase = childNodeList[index], cust = xBase.customClass;
                if (cust.nodeName != null && string.Compare(cust.nodeName, "v") == 0) {
                    CT_v d = CreateValue(false);
                    //
                    // SRCのnodeValueを利用するだけ、CT_vのPARSEは不要
                    d.nodeValue = cust.nodeValue;
                    xBase.customClass = d;

				} else if (cust.nodeName != null && string.Compare(cust.nodeName, "f") == 0) {
					CT_f d = CreateFunc(false), s = (CT_f)cust;

					// The t, ref and si attributes go into typed fields and are registered, and
					// any other attribute is copied by name and value.
					for (int i = 0; i < s.attributeList.Count; i++) {
						XlsxBaseAttr a = s.attributeList[i];
						if (string.Compare(a.name, "t") == 0) {
							d.t = new XlsxBaseAttr();
							d.t.name = a.name;
							d.t.value = a.value;
							d.LearnAttribute(a.name, null, d.t, true);
						} else if (string.Compare(a.name, "ref") == 0) {
							d.reference = new XlsxBaseAttr();
							d.reference.name = a.name;
							d.reference.value = a.value;
							d.LearnAttribute(a.name, null, d.reference, true);
						} else if (string.Compare(a.name, "si") == 0) {
							d.si = new XlsxBaseAttr();
							d.si.name = a.name;
							d.si.value = a.value;
							d.LearnAttribute(a.name, null, d.si, true);
						} else {
							d.LearnAttribute(a.name, a.value);
						}
					}
					//
					// CTRL STRING のチェック
					//
					if (s.formulaCtrl.isModify) {
						s.formulaCtrl.FlashString(ref s.nodeValue);
						s.LoadCtrlString();
					}
					//
					// !!!nodeValue ---> !!!
					//
					d.nodeValue = s.nodeValue;
					d.LoadCtrlString();
					// SetSharedRef runs after LoadCtrlString, so it sees the parsed formula state.
					d.SetSharedRef();

					xBase.customClass = d;
				}
			}
			// The position, style index and compact value are copied directly; r is duplicated
			// without registration, while t and s are re-registered with LearnAttribute.
			rx = cell.rx;
			ry = cell.ry;
			internals = cell.internals;
			if (cell.r != null) {
				r = new XlsxBaseAttr();
				r.name = cell.r.name;
				r.value = cell.r.value;
			}
			vMode = cell.vMode;
			vValue = cell.vValue;
			if (XlsxBaseAttr.IsValid(cell.t)) {
				t = new XlsxBaseAttr();
				t.name = cell.t.name;
				t.value = cell.t.value;
				LearnAttribute("t", null, this.t, true);
			}
			if (XlsxBaseAttr.IsValid(cell.s)) {
				s = new XlsxBaseAttr();
				s.name = cell.s.name;
				s.value = cell.s.value;
				LearnAttribute("s", null, this.s, true);
			}
		}

		internal CT_v CreateValue(bool appendDefaultList)
		{
			// A v node now carries the value, so the compact value has to be cleared or
			// GetCellValue would still read vValue.
			this.vMode = 0;	// Define, not
			this.vValue = 0;
			CT_v ct_v = new CT_v();
			ct_v.SetParent(this,"v");
			this.v = ct_v;
			// With false, the node is only attached to this.v; the caller is responsible for
			// putting it into the child list.
			if (appendDefaultList) {
				AppendDefaultNodeList(null, ct_v);
				SetModify();
			}
			return ct_v;
		}
		internal CT_f CreateFunc(bool appendDefaultList)
		{
			CT_f ct_f = new CT_f();
			ct_f.SetParent(this, "f");
			this.f = ct_f;
			if (appendDefaultList) {
				AppendDefaultNodeList(null, ct_f);
				SetModify();
			}
			return ct_f;
		}
		/// <summary>
		/// True only for the master cell of a shared formula, meaning f has valid t, ref and si and
		/// t equals "shared".
		/// </summary>
		internal bool IsSharedFormulaBase()
		{
			if (this.f == null) return false;
			if (
				!XlsxBaseAttr.IsValid(f.t) ||
				!XlsxBaseAttr.IsValid(f.reference) ||!XlsxBaseAttr.IsValid(f.si) ||
				 string.Compare(f.t.value,"shared") != 0
				) {
				return false;
			}
			return true;
		}

		#region for ADJ
		internal bool GetCellValue(ref XlsxCellValue cellValue)
		{
#region No-Check
			if (null == cellValue)
				return false;
			// The style index is reported for every non-null request, including the false return
			// from the compact path.
			cellValue.xfno = this.internals;
#endregion

			//
			// FAST VALUE
			//
			if (vMode != 0) {
				// In the compact form, t = "s" means vValue is a shared-string index, and a
				// missing string becomes "". Any other t returns false, and no t yields a Long.
				if (XlsxBaseAttr.IsValid(this.t)) {
					if (string.Compare(t.value, "s") == 0) {
						cellValue.valueType = XlsxCellValueType.String;
						cellValue.s = ((CT_worksheet)parent.parent.parent).xlsxBookData.GetSharedString(this.vValue);
						if (cellValue.s == null) {
							cellValue.s = "";
						}
						cellValue.strVal = "";
						return true;
					}
					// NO-SHARED-STRING
					return false;
				} else {
					cellValue.valueType = XlsxCellValueType.Long;
					cellValue.lVal = vValue;
					return true;
				}
			}


			string v = (null != this.v && null != this.v.nodeValue) ? this.v.nodeValue : "";
			int l = v.Length;

#region No-Data-For-V
			//
			// <c r="D2" s="0"></c>
			// <c r="N1" s="34" t="s"></c>
			// <c r="B2" s="0" t="b"><f t="shared" si="0"/>   </c>
			// <c r="A1" s="0" t="str"><f>1</f>     </c>
			if (l <= 0) {
				// A cell with no value text is reported as XFNO, meaning style only; it returns
				// here unless it has a formula, and in that case the formula is resolved below.
				cellValue.valueType = XlsxCellValueType.XFNO;
				cellValue.s = "";
				cellValue.strVal = "";
				if (null == this.f) {
					return true;
				}
			}
#endregion
			//
			// shared string の可能性
			//

			//
			// <c r="N1" s="34" t="s"><v>7</v></c> ---> DIRECT
			// <c r="N3" s="40" t="str"><f>IF(LEN(TRIM(N1))>0,1,"")</f><v>1</v></c> ---> SHARED
			//

			if (XlsxBaseAttr.IsValid(this.t)) {

#region switch
				int val = 0;
				// "n" and unrecognised t values fall through to the formula and plain-number
				// handling below.
				switch (t.value) {
				case "s":
					// string
					cellValue.valueType = XlsxCellValueType.String;
					val = 0;
					int.TryParse(v, out val);
					cellValue.s = ((CT_worksheet)parent.parent.parent).xlsxBookData.GetSharedString(val);
					cellValue.strVal = "";
					return true;
				case "str":
					cellValue.valueType = XlsxCellValueType.FormulaS;
					cellValue.s = null != this.f ? this.f.nodeValue : "";
					// When f has no text and is marked shared, the formula text comes from the
					// sheet's shared formula data for this rx, ry. If f is null, s is "", so f.t
					// is never touched.
					if (cellValue.s == null && (null != this.f.t)) {
						if (string.Compare(this.f.t.value, "shared") == 0) {
							cellValue.s = ((CT_worksheet)parent.parent.parent).xlsxSheetData.GetSharedFormulaString(rx, ry);
						}
					}
					cellValue.strVal = v;
					return true;
				case "e":
					// error
					cellValue.valueType = XlsxCellValueType.FormulaS;
					cellValue.s = null != this.f ? this.f.nodeValue : "";
					if (cellValue.s == null && (null != this.f.t)) {
						if (string.Compare(this.f.t.value, "shared") == 0) {
							cellValue.s = ((CT_worksheet)parent.parent.parent).xlsxSheetData.GetSharedFormulaString(rx, ry);
						}
					}
					cellValue.strVal = v;
					return true;
				case "b":
					// bool
					cellValue.valueType = XlsxCellValueType.Long;
					cellValue.s = null != this.f ? this.f.nodeValue : "";
					if (cellValue.s == null && (null != this.f.t)) {
						if (string.Compare(this.f.t.value, "shared") == 0) {
							cellValue.s = ((CT_worksheet)parent.parent.parent).xlsxSheetData.GetSharedFormulaString(rx, ry);
						}
					}

					// A boolean value such as "1" or "0" is returned as a Long in lVal.
					int.TryParse(v, out cellValue.lVal);
					cellValue.strVal = "";
					return true;

				case "inlineStr":
					cellValue.valueType = XlsxCellValueType.String;
					cellValue.s = v;
					cellValue.strVal = "";
					return true;
				case "n":
					// number
					break;
				case "d":
					// date
					cellValue.valueType = XlsxCellValueType.DateString;
					cellValue.s = v;
					cellValue.strVal = "";
					return true;
				}
#endregion
			}

			// A formula with no specific t is treated as having a numeric result, and the v text
			// is parsed as a double in the invariant culture.
			if (null != this.f) {
				//
				// 静的チェック
				//
				if (null != this.f.nodeValue) {
					// SIMPLE
					cellValue.s = this.f.nodeValue;
					cellValue.valueType = XlsxCellValueType.Double;

					double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out cellValue.dblVal);

					return true;
				} else if (this.f.t != null) {
					if (string.Compare(this.f.t.value, "shared") == 0) {
						// SHARED
						cellValue.s = ((CT_worksheet)parent.parent.parent).xlsxSheetData.GetSharedFormulaString(rx, ry);
						cellValue.valueType = XlsxCellValueType.Double;

						double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out cellValue.dblVal);

						return true;
					}
				}

			}
			// DIRECT
			cellValue.s = "";
#region CASE-FAST-BODY
			// Plain values of up to 9 characters without '.' or 'E' become Long; e.g. "123456789"
			// gives Long 123456789, while "1.5E3" gives Double 1500. This limit is <= 9, unlike
			// the < 9 used for compaction.
			if (l <= 9 && (!v.Contains(".")) && (!v.Contains("E"))) {
				cellValue.valueType = XlsxCellValueType.Long;
				int.TryParse(v, out cellValue.lVal);
			} else {
				cellValue.valueType = XlsxCellValueType.Double;

				double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out cellValue.dblVal);
			}
#endregion
			// strVal always keeps the raw v text for plain values.
			cellValue.strVal = v;
			return true;
		}
		/// <summary>
		/// Returns right away for XFNO values, so a style-only write leaves the contents in place.
		/// Bit 2 of mode marks an existing formula, and bit 1 marks an incoming formula.
		/// </summary>
		internal void ClearCell(XlsxCellValue cellValue)
		{
			//
			// リセット条件が少ないパターンを先に判定
			//
			if (cellValue.valueType == XlsxCellValueType.XFNO)
				return;

			uint mode = null != this.f ? (uint)2 : (uint)0;
			
			//
			// 書き込む値がf属性を含んでいる場合は計算位置を更新するためいったん開放する
			//
			if (null != this.f) {
				((CT_worksheet)this.parent.parent.parent).xlsxSheetData.MoveSharedFormulaBase(this, rx, ry, rx, ry);
			}

			int n = childNodeList.Count;
#region CLEAR-CHILD-NODE
			// Each child's customClass is detached before the list is cleared.
			for (int i = 0; i < n; i++) {
				XlsxBase cust = childNodeList[i];
				if (cust.customClass != null) {
					cust.customClass = null;
				}
				cust = null;
			}
			if (n != 0) {
				childNodeList.Clear();
			}
#endregion
			//
			// CLEAR-CHILD
			//
			v = null;f = null;
			this.vMode = 0;this.vValue = 0;

            //
            // t属性の初期化
            //
            if (XlsxBaseAttr.IsValid(this.t)) {
				// t is blanked and removed so that WriteValue can set a type matching the new
				// value.
				this.t.value = "";
				RemoveAttribute("t");
			}

			//
			// 数式判定
			//
			switch (cellValue.valueType) {
			case XlsxCellValueType.FormulaV:
			case XlsxCellValueType.FormulaS:
				mode |= (uint)1;
				break;
			}

			//
			// 計算チェーン登録チェック
			//
			if (mode == 1 || mode == 2) {
				int sheetno = ((CT_worksheet)this.parent.parent.parent).ownSheetIndex;
				((CT_worksheet)this.parent.parent.parent).xlsxBookData.SearchCalcChain(this.rx, this.ry, sheetno, (mode == 2), this);

				if (((CT_sheetData)this.parent.parent).streamMode == StreamMode.Write) {
					((CT_sheetData)this.parent.parent).SelectCell(rx, ry);
				}
			}
		}

		internal void DeleteV()
		{
			DELETE_DEFAULT_NODE_TAG(this.v, "v");
		}
		internal bool WriteValue(XlsxCellValue cellValue)
		{
			// ClearCell must run first, since it removes the old v/f children and the t attribute
			// before the new ones are added.
			ClearCell(cellValue);

#region set xfstyle
			// Without s, the style comes from cellValue.xfno, then the row's s, then the column
			// default from GetColXfNo; e.g. xfno -1 with row s="5" gives s="5". If all three are
			// negative, no s is added.
			if (false == XlsxBaseAttr.IsValid(this.s)) {
				int xfno = cellValue.xfno;
				if (xfno < 0) {
					CT_row row = (CT_row)this.parent;
					if (XlsxBaseAttr.IsValid(row.s)) {
						int.TryParse(row.s.value, out xfno);
					}
				}
				if (xfno < 0) {
					CT_worksheet worksheet = (CT_worksheet)this.parent.parent.parent;
					if (null != worksheet) {
						XlsxSheetData sheetData = worksheet.xlsxSheetData;
						if (null != sheetData) {
							xfno = sheetData.GetColXfNo(rx);
						}
					}
				}
				if (xfno >= 0) {
					this.internals = xfno;
					this.s = new XlsxBaseAttr();
					this.s.value = this.internals.ToString();
					LearnAttribute("s", null, this.s, true);
				}
			} else {
				// With an existing s, a non-negative xfno overwrites it, and XFNO with xfno -1
				// blanks it and sets internals to 0.
				if (cellValue.xfno >= 0) {
					this.internals = cellValue.xfno;
					this.s.value = this.internals.ToString();
					LearnAttribute("s", null, this.s, true);
				} else if (cellValue.valueType == XlsxCellValueType.XFNO && cellValue.xfno == -1) {
					/* delete xfstyle */
					this.s.value = "";
					this.internals = 0;
					LearnAttribute("s", null, this.s, true);
				}
			}
#endregion

#region write v value
			// Long and String values use the compact form with no v node; a String stores its
			// shared-string index from SearchStringNo and sets t to "s".
			switch (cellValue.valueType) {
			case XlsxCellValueType.Long:
				this.vMode = 1;
				this.vValue = cellValue.lVal;
				break;
			case XlsxCellValueType.InitValue:
				this.vMode = 0;
				this.vValue = 0;
				DeleteV();
				break;
			case XlsxCellValueType.Int64:
				this.v = CreateValue(true);
				this.v.nodeValue = cellValue.i64Val.ToString();
				break;
			case XlsxCellValueType.Double:
				this.v = CreateValue(true);
				// "R" with the invariant culture writes a round-trippable number using '.' as the
				// decimal separator.
				this.v.nodeValue = cellValue.dblVal.ToString("R", CultureInfo.InvariantCulture);
				break;
			case XlsxCellValueType.String:
				if (t == null) {
					this.t = new XlsxBaseAttr();
				}
				t.value = "s";
				LearnAttribute("t", null, t, false);
				this.vMode = 1;
				this.vValue = ((CT_worksheet)this.parent.parent.parent).xlsxBookData.SearchStringNo(cellValue.s);
				break;
			case XlsxCellValueType.FormulaV:
				this.f = CreateFunc(true);
				this.f.nodeValue = cellValue.s;
				this.f.LoadCtrlString();
				// isNonValueTag leaves out the cached result, so only the formula element is
				// written.
				if (false == cellValue.isNonValueTag) {
					this.v = CreateValue(true);
					this.v.nodeValue = cellValue.dblVal.ToString("R", CultureInfo.InvariantCulture);
				}
				break;
			case XlsxCellValueType.FormulaS:
				this.f = CreateFunc(true);
				this.f.nodeValue = cellValue.s;
				this.f.LoadCtrlString();
				if (false == cellValue.isNonValueTag) {
					this.v = CreateValue(true);
					this.v.nodeValue = cellValue.strVal;
				}
				if (t == null) {
					this.t = new XlsxBaseAttr();
				}
				t.value = "str";
				LearnAttribute("t", null, t, false);
				break;
			case XlsxCellValueType.DateString:
				if (t == null) {
					this.t = new XlsxBaseAttr();
				}
				t.value = "d";
				LearnAttribute("t", null, t, false);
				this.v = CreateValue(true);
				this.v.nodeValue = cellValue.s;
				break;
			}
#endregion
			SetModify();
			return true;
		}
		/// <summary>
		/// A non-null string takes priority and the int is ignored.
		/// </summary>
		internal bool WriteValue(int value, string stringValue)
		{
			XlsxCellValue cellValue = new XlsxCellValue();
			if (null != stringValue) {
				cellValue.valueType = XlsxCellValueType.String;
				cellValue.s = stringValue;
			} else {
				cellValue.valueType = XlsxCellValueType.Long;
				cellValue.lVal = value;
			}
			return WriteValue(cellValue);
		}
		#endregion
		#region Load and Save
		internal CT_c Load(CellIndexInfo cellIndexInfo) {
			// The current stream position is saved and restored around the read, so reading a cell
			// does not disturb the stream position the caller relies on.
			long pos = ((CT_sheetData)this.parent.parent).searchStream.Position;
			((CT_sheetData)this.parent.parent).searchStream.Seek(cellIndexInfo.pos, System.IO.SeekOrigin.Begin);

			byte[] bytes = new byte[cellIndexInfo.len];
			((CT_sheetData)this.parent.parent).searchStream.Read(bytes, cellIndexInfo.len);
			((CT_sheetData)this.parent.parent).searchStream.Seek(pos, System.IO.SeekOrigin.Begin);
			return GetCell(bytes);
		}
		/// <summary>
		/// Record layout: ry, rx, r, s, t, vMode (1 byte), vValue, an f flag followed by eleven f
		/// attributes and the f text, then a v flag followed by the v text. The record is appended
		/// at the stream's current position, and that position and the length go into
		/// cellIndexInfo.
		/// </summary>
		internal bool Save(ref CellIndexInfo cellIndexInfo) {
			System.IO.MemoryStream memory = new System.IO.MemoryStream();
			WriteIntData(memory, this.ry);
			WriteIntData(memory, this.rx);
			WriteAttributeData(memory, r);
			WriteAttributeData(memory, s);
			WriteAttributeData(memory, t);
			WriteData(memory, this.vMode);
			WriteIntData(memory, this.vValue);
			WriteIntData(memory, null != this.f ? 1 : 0);
			if (this.f != null) {
				WriteAttributeData(memory, null != this.f ? this.f.ca : null);
				WriteAttributeData(memory, null != this.f ? this.f.ce : null);
				WriteAttributeData(memory, null != this.f ? this.f.d : null);
				WriteAttributeData(memory, null != this.f ? this.f.dt2D : null);
				WriteAttributeData(memory, null != this.f ? this.f.dtr : null);
				WriteAttributeData(memory, null != this.f ? this.f.fill : null);
				WriteAttributeData(memory, null != this.f ? this.f.r1 : null);
				WriteAttributeData(memory, null != this.f ? this.f.r2 : null);
				WriteAttributeData(memory, null != this.f ? this.f.reference : null);
				WriteAttributeData(memory, null != this.f ? this.f.si : null);
				WriteAttributeData(memory, null != this.f ? this.f.t : null);
				WriteStringData(memory, null != this.f ? this.f.nodeValue : null);
			}
			WriteIntData(memory, null != this.v ? 1 : 0);
			if (this.v != null) {
				WriteStringData(memory, null != this.v ? this.v.nodeValue : null);
			}
			// GetBuffer can be longer than the data, so only memory.Length bytes are written.
			byte[] bytes = memory.GetBuffer();
			cellIndexInfo.pos = ((CT_sheetData)this.parent.parent).searchStream.Position;
			cellIndexInfo.len = (int)memory.Length;
			try {
				((CT_sheetData)this.parent.parent).searchStream.Write(bytes, (int)memory.Length);
			} catch {
				return false;
			}
			return true;
		}
		/// <summary>
		/// Must read fields in exactly the order Save writes them, so any change to one side must
		/// be mirrored in the other. Valid attributes and the f/v nodes are added to this object's
		/// lists.
		/// </summary>
		internal CT_c GetCell(byte[] bytes)
		{
			System.IO.MemoryStream memory = new System.IO.MemoryStream(bytes);
			this.ry = ReadIntData(memory);
			this.rx = ReadIntData(memory);
			this.r = ReadAttributeData(memory);
			if (XlsxBaseAttr.IsValid(r)) {
				this.attributeList.Add(r);
			}
			this.s = ReadAttributeData(memory);
			if (XlsxBaseAttr.IsValid(s)) {
				// int.Parse throws if the stored s text is not an integer.
				this.internals = int.Parse(this.s.value);
				this.attributeList.Add(s);
			}
			this.t = ReadAttributeData(memory);
			if (XlsxBaseAttr.IsValid(t)) {
				this.attributeList.Add(t);
			}
			this.vMode = ReadData(memory);
			this.vValue = ReadIntData(memory);
			int n = ReadIntData(memory);
			if (n == 1) {
				this.f = new CT_f();
				this.f.SetParent(this, "f");
				this.f.nodeName = "f";
				this.f.ca = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.ca)) {
					this.f.attributeList.Add(this.f.ca);
				}
				this.f.ce = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.ce)) {
					this.f.attributeList.Add(this.f.ce);
				}
				this.f.d = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.d)) {
					this.f.attributeList.Add(this.f.d);
				}
				this.f.dt2D = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.dt2D)) {
					this.f.attributeList.Add(this.f.dt2D);
				}
				this.f.dtr = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.dtr)) {
					this.f.attributeList.Add(this.f.dtr);
				}
				this.f.fill = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.fill)) {
					this.f.attributeList.Add(this.f.fill);
				}
				this.f.r1 = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.r1)) {
					this.f.attributeList.Add(this.f.r1);
				}
				this.f.r2 = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.r2)) {
					this.f.attributeList.Add(this.f.r2);
				}
				this.f.reference = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.reference)) {
					this.f.attributeList.Add(this.f.reference);
				}
				this.f.si = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.si)) {
					this.f.attributeList.Add(this.f.si);
				}
				this.f.t = ReadAttributeData(memory);
				if (XlsxBaseAttr.IsValid(this.f.t)) {
					this.f.attributeList.Add(this.f.t);
				}
				this.f.nodeValue = ReadStringData(memory);
				this.f.SetSharedRef();
				this.childNodeList.Add(this.f);
			}
			n = ReadIntData(memory);
			if (n == 1) {
				this.v = new CT_v();
				this.v.SetParent(this, "v");
				this.v.nodeName = "v";
				this.v.nodeValue = ReadStringData(memory);
				this.childNodeList.Add(this.v);
			}
			return this;
		}
		internal byte ReadData(System.IO.MemoryStream memory) {
			// ReadByte returns -1 at the end of the stream, which the cast turns into 255.
			int n = memory.ReadByte();
			return (byte)n;
		}
		internal int ReadIntData(System.IO.MemoryStream memory) {
			byte[] bytes = new byte[4];
			memory.Read(bytes, 0, 4);
			return BitConverter.ToInt32(bytes, 0);
		}
		/// <summary>
		/// Strings are stored as a 4-byte BitConverter length followed by Encoding.Default bytes; a
		/// length of 0 reads back as null, so an empty string saved comes back as null.
		/// </summary>
		internal string ReadStringData(System.IO.MemoryStream memory) {
			byte[] bytes = new byte[4];
			memory.Read(bytes, 0, 4);
			int n = BitConverter.ToInt32(bytes, 0);
			if (n == 0) {
				return null;
			}
			bytes = new byte[n];
			memory.Read(bytes, 0, n);
			return System.Text.Encoding.Default.GetString(bytes);
		}
		/// <summary>
		/// A name length of 0 means there is no attribute, which yields null; a value length of 0
		/// leaves value null rather than "".
		/// </summary>
		internal XlsxBaseAttr ReadAttributeData(System.IO.MemoryStream memory) {
			byte[] bytes = new byte[4];
			memory.Read(bytes, 0, 4);
			int n = BitConverter.ToInt32(bytes, 0);
			XlsxBaseAttr attr = null;
			if (n != 0) {
				attr = new XlsxBaseAttr();
				bytes = new byte[n];
				memory.Read(bytes, 0, n);
				attr.name = System.Text.Encoding.Default.GetString(bytes);
				bytes = new byte[4];
				memory.Read(bytes, 0, 4);
				n = BitConverter.ToInt32(bytes, 0);
				if (n == 0) {
					return attr;
				}
				bytes = new byte[n];
				memory.Read(bytes, 0, n);
				attr.value = System.Text.Encoding.Default.GetString(bytes);
			}
			return attr;
		}

		internal void WriteData(System.IO.MemoryStream memory, byte value) {
			memory.WriteByte(value);
			return;
		}
		internal void WriteIntData(System.IO.MemoryStream memory, int value) {
			memory.Write(BitConverter.GetBytes(value), 0, 4);
			return;
		}
		internal void WriteStringData(System.IO.MemoryStream memory, string value) {
			// Both null and "" are written as length 0.
			if (string.IsNullOrEmpty(value)) {
				memory.Write(BitConverter.GetBytes(0), 0, 4);
				return;
			}
			byte[] header = System.Text.Encoding.Default.GetBytes(value);
			memory.Write(BitConverter.GetBytes(header.Length), 0, 4);
			memory.Write(header, 0, header.Length);
			return;
		}
		internal void WriteAttributeData(System.IO.MemoryStream memory, XlsxBaseAttr attr) {
			// An invalid attribute is written as a single zero length, which ReadAttributeData
			// reads back as null.
			if (!XlsxBaseAttr.IsValid(attr)) {
				memory.Write(BitConverter.GetBytes(0), 0, 4);
				return;
			}
			byte[] header = System.Text.Encoding.Default.GetBytes(attr.name);
			memory.Write(BitConverter.GetBytes(header.Length), 0, 4);
			if (header.Length != 0) {
				memory.Write(header, 0, header.Length);
			}
			header = System.Text.Encoding.Default.GetBytes(attr.value);
			memory.Write(BitConverter.GetBytes(header.Length), 0, 4);
			if (header.Length != 0) {
				memory.Write(header, 0, header.Length);
			}
			return;
		}
		#endregion
	}
	/// <summary>
	/// pos and len locate one cell's record in the sheet data's searchStream; Save and Load shown
	/// here do not set rx.
	/// </summary>
	internal class CellIndexInfo {
		internal int rx = 0;
		internal int len = 0;
		internal long pos = 0;
	}
}

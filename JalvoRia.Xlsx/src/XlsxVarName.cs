/*
 * Keeps a table of variable occurrences, each a name with a cell position (sx, sy), a style index
 * and an optional text box. The table is held in the order ChildCompare defines, so the SortArray
 * base can find entries by binary search. Names compare case-insensitively first, so every
 * occurrence of a name forms one contiguous run; GetVarIndexPosition returns that run as a start
 * index and a count. A static prefix string, shared by all instances, decides what text counts as
 * a variable. ChangeAddress moves stored positions when cells shift and drops entries for which
 * the address helper returns code 2.
 */
using System;
using System.Collections.Generic;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Xlsx
{
	internal class XlsxVarNameDef
	{
		internal string			name;				// ヸｸｺｮｼ
		internal int			sx;					// ｽﾃｰﾄｽX
		internal int			sy;					// ｽﾃｰﾄｽY
		internal int			xf;					// ｽﾌﾀ・Index
		internal int			txtBoxId;			// ﾃｷｽﾄﾎﾞｯｸｽID
		internal CT_txBody 		txBody;				// ﾃｷｽﾄﾎﾞｯｸｽ

		public XlsxVarNameDef (
		)
		{
		}
	}
	internal class XlsxVarName : SortArray <XlsxVarNameDef>
	{
		//--- ﾍﾞｽﾄｱﾝｻｰ
		internal const int		VAR_MODE_ALL				= 0x00;	// すべて取得
		internal const int		VAR_MODE_INVALID_ANSER		= 0x01;	// 解が無い変数は除く
		internal const int		VAR_MODE_INVALID_TEXTBOX	= 0x02;	// テキストボックスに存在する変数以外は除く
		internal const int		VAR_MODE_INVALID_CELLTEXT	= 0x04;	// セル上のテキストに存在する変数以外は除く

		/// <summary>
		/// Shared by every instance; SetKeyWord ignores null or empty input, so this never becomes
		/// empty.
		/// </summary>
		internal static string	keyWord						= "**";
		internal static int		insertMode					= 0;
		//--- ﾒﾝﾊﾞ
		internal List <XlsxVarNameDef>	searchTable	=new List <XlsxVarNameDef> ();

		public XlsxVarName (
		)
		{
		}
		/// <summary>
		/// Appends copies of each entry to s in this table's order without clearing s first; a text
		/// body goes into a new CT_txBody object through Copy.
		/// </summary>
		internal void CopyTo (
			ref XlsxVarName  s		// 出力
		)
		{
			int		dataCount	=searchTable.Count;

			for (int n =0; n < dataCount; n ++) {
				XlsxVarNameDef		vn      =new XlsxVarNameDef ();
				XlsxVarNameDef		sourceVn=searchTable [n];

				vn.name       =sourceVn.name;
				vn.sx         =sourceVn.sx;
				vn.sy         =sourceVn.sy;
				vn.xf         =sourceVn.xf;
				vn.txtBoxId   =sourceVn.txtBoxId;
				if (sourceVn.txBody != null) {
					if (vn.txBody == null)
						vn.txBody	=new CT_txBody ();
					vn.txBody.Copy (sourceVn.txBody);
				}

				s.searchTable.Add (vn);
			}
		}
		protected override void Dispose (bool disposing)
		{
			if (!(disposed)) {
				if (disposing) {
					searchTable.Clear ();
					searchTable	=null;		// 必ずInitializeで解放して下さい。
				}
			}
			base.Dispose (disposing);
		}

		internal static string GetKeyWord (
		)
		{
			return (keyWord);
		}
		internal static bool IsKeyWord (
			string		s
		)
		{
			if (String.IsNullOrEmpty (s))
				return (false);
			// Only the first keyWord.Length characters are compared, case-sensitively: with "**",
			// "**total" matches and "*x" does not.
			if (String.Compare (s, 0, keyWord, 0, keyWord.Length) != 0)
				return (false);
			return (true);
		}
		internal static void SetKeyWord (
			string		s
		)
		{
			if (String.IsNullOrEmpty (s))
				return;
			keyWord	=s;
		}

		internal int SearchVarNameNo (
			XlsxVarNameDef		varNameDef,
			bool				isCreate
		)
		{
			int		n;

			// An existing equal entry returns its index; otherwise the entry is passed to
			// SortedAddChild and that result is returned.
			n	=BinarySearch (varNameDef, SearchMode.FindOnly, searchTable);
			if (n >= 0)
				return (n);
			return (SortedAddChild (varNameDef, searchTable));
		}
		internal bool GetVarIndexPosition (string s, ref int startPos, ref int varCount)
		{
			if (s == null)
				return (false);

			XlsxVarNameDef		v		=new XlsxVarNameDef ();
			v.name	=s;
			int		n	=BinarySearch (v, SearchMode.FindOfStartPos, searchTable);
			if (n < 0)
				return (false);
			varCount	=0;
			startPos	=n;
			int		nCount	=searchTable.Count;
			// Counts forward from the found index while names match case-insensitively; for names
			// A, B, B, C and s = "b" found at 1, varCount becomes 2.
			for (int i =n; i < nCount; i ++) {
				if (String.Compare (s, searchTable [i].name, true) != 0)
					break;
				varCount	++;
			}
			if (varCount <= 0)
				return (false);
			return (true);
		}
		internal XlsxVarNameDef GetVarNameDef (
			int			index
		)
		{
			if (index < 0 || index >= searchTable.Count)
				return (null);
			return (searchTable [index]);
		}
		internal override int ChildCompare (XlsxVarNameDef item1, XlsxVarNameDef item2)
		{
			int checkCode;

			checkCode	=String.Compare (item1.name, item2.name, true);
			if (checkCode != 0)
				return (checkCode);

			checkCode	=item1.txtBoxId - item2.txtBoxId;
			if (checkCode != 0)
				return (checkCode);

			// Occurrences in the same nonzero text box but with different body objects never
			// compare equal, so both are kept.
			if (item1.txtBoxId != 0 && item1.txBody != item2.txBody)
				return (-1);

			// Row, then column: entries at (sx 1, sy 3) and (sx 5, sy 3) give -4, which puts the
			// first ahead.
			checkCode	=item1.sy - item2.sy;
			if (checkCode != 0)
				return (checkCode);

			checkCode	=item1.sx - item2.sx;
			return (checkCode);
		}

		internal bool ChangeAddress (
			int		baseX,			// 移動の基準となるX。このXを含んで移動する。
			int		baseY,			// 移動の基準となるY。このYを含んで移動する。
			int		deleteXCount,	// 削除が発生するX方向のアドレス幅
			int		deleteYCount,	// 削除が発生するY方向のアドレス幅
			int		moveXCount,		// 移動するX方向のアドレス幅
			int		moveYCount		// 移動するY方向のアドレス幅
		)
		{
			int			count	=searchTable.Count;
			bool		touched	=false;
			for (int i =0; i < count; i ++) {
				XlsxVarNameDef		v		=searchTable [i];
				if (v != null) {
					int		x, y;
					x	=v.sx;
					y	=v.sy;
					// The entry's own sx and sy are updated in place through ref; any nonzero code
					// marks the table as touched.
					int		touchCode	=FormulaCtrl.ChangeAddressXYW (baseX, baseY, deleteXCount, deleteYCount, moveXCount, moveYCount,
								ref v.sx, ref v.sy, 3,
								ref x, ref y, 3,
								false);
					if (touchCode != 0)
						touched	=true;
					if (touchCode == 2) {
						// Stepping i and count back keeps the loop on the entry that slides into
						// this slot.
						searchTable.RemoveAt (i);
						i	--;
						count	--;
					}
				}
			}
			return (touched);
		}
	}
}

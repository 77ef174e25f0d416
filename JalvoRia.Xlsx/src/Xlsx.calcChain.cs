/*
 * Holds the calculation chain, a list of formula cells given by cell reference and sheet number,
 * and lets callers find, add or delete a cell's entry. Parsing collects each c child as a CT_c2
 * through the child-array helper, and the other methods read these from mainNodeList. The first
 * SearchCalcChain call numbers the entries in document order, fills in missing sheet numbers and
 * copies the entries into searchTable in sheet, row, column order. SetElementData drops deleted
 * entries, rewrites the main list in that order and adjusts i and s before the default write.
 */
using System;
using System.Xml;
using System.Collections.Generic;
 
namespace JalvoRia.Xlsx
{
	#region CT_calcChain
	// ECMA-376_2006(ja-JP).pdf P[-1284] 
	// CT_calcChain	CalcChain は計算ﾁｪｲﾝ
	// attr
	//		xmlns
	// extA
	//		c 1つ以上の計算セル
	//			r
	//			i	値なし=0 固定？
	//			s	省略可能
	//			l	既定値は無視の属性
	//			a	既定値は無視の属性
	//			t	既定値は無視の属性

	internal class CT_calcChain : XlsxBase
	{
		// ソート済みか?
		internal bool sorted;

		// 更新したか?
		internal bool updated;

		// 検索用情報　CT_ﾌｧｲﾙすべてが格納されている必要がある
		internal List<XlsxBase> searchTable = new List<XlsxBase>();	// Reference列値

		//	オーバーライドメソッド
		#region public CT_calcChain()	コントラクタ
		public CT_calcChain()
		{
		}
		#endregion
		#region public CT_calcChain(System.Xml.XmlReader reader, XlsxBase parent)	コンストラクタ
		public CT_calcChain(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent, null);
			this.GetElementData(reader);
		}
		#endregion
		#region protected override void Dispose(bool disposing)	デストラクタ
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed)
			{
				if (disposing)
				{
					// ｻﾞしたい処理
					this.searchTable.Clear();
					this.searchTable = null;
				}
			}
			base.Dispose(disposing);
		}
		#endregion
		#region internal override bool GetElementData(System.Xml.XmlReader reader)	要素データ取得
		/// <summary>
		/// 要素データ取得
		///		ｻﾌﾞ木構造データを取得する。自分の'.Element'要素部分から読み取り開始する。
		/// </summary>
		/// <param name="reader">読み込みｽﾄﾘｰﾑの現在位置は自分の'.Element'要素部分</param>
		/// <returns>true で成功</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// 要素名ｲﾝｽﾀﾝｽに保存
			this.SetOriginalNodeName(reader);

			// 属性取得
			if (reader.HasAttributes == true)
			{
				int cnt = reader.AttributeCount;
				for (int i = 0; i < cnt; i++)
				{
					reader.MoveToAttribute(i);

					switch (reader.Name)
					{
						default:
							// 上記で扱わなかった属性を記憶する。
							this.LearnAttribute(reader.Name, reader.Value, null, false);
							break;
					}
				}
				reader.MoveToElement();
			}


			// 終了要素か空要素なら終る
			if (reader.IsEmptyElement == true)
			{
				// 自分は空要素タグで記述されているので処理完了
				return (true);
			}

			// 子ノード取得
			while (reader.Read())
			{
				// 終了要素なら終る
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
				{
					break;
				}

				// Elementなら処理開始
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "c":
							// この要素をｸﾞﾛｰﾊﾞﾙClassﾘｽﾄに取り込む
							base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_c2>(reader);
							break;

						default:
							// この要素を子要素として載せていく
							base.AppendDefaultNodeList(reader);
							break;
					}
				}
			}

			return (true);
		}
		#endregion
		#region internal bool SetElementData(XlsxXml xml, string namespaceURI)	要素データ書き込み
		/// <summary>
		/// 要素データ書き込み
		/// </summary>
		internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{

			int max = this.GetMainChildCount();

			// 不要な子要素を消す
			for (int i = 0; i < max; i++)
			{
				CT_c2 v = (CT_c2)this.mainNodeList[i];
				// RemoveAt shifts later entries down, so i and max are decremented to revisit the
				// same index and keep the bound right.
				if (v.deleted == true)
				{
					v = null;
					this.mainNodeList.RemoveAt(i);
					i--;
					max--;
				}
			}

			// 検索ﾘｽﾄの内容を main nodelistに再度登録する
			if (this.searchTable.Count > 0)
			{
				int okari = 0;

				// Entry i of the main list is replaced by entry i of searchTable, so the list is
				// written in sheet, row, column order. This requires searchTable to hold the same
				// entries as the main list after the removals above.
				for (int i = 0; i < max; i++)
				{

					CT_c2 c = (CT_c2) this.searchTable[i];
					this.mainNodeList[i] = c;

					// setIflg records whether the entry had no i attribute, because a newly
					// created one must also be registered through LearnAttribute.
					bool setIflg= true;
					if (c.i != null)
					{
						setIflg = false;
					}

					// ｼｰﾄ保障位置と同じなら消す。
					if (okari != c.internali)
					{
						// i属性を求める
						if (c.i == null)
						{
							c.i = new XlsxBaseAttr();
						}
						// The sheet number is written only where it differs from the previous
						// entry. For sorted sheets 1, 1, 2, the first entry gets i "1", the second
						// has any existing i emptied, and the third gets i "2".
						c.i.value = c.internali.ToString();
						if (setIflg)
						{
							c.LearnAttribute("i", null, c.i, false);
						}

					}
					else
					{
						if (!setIflg)
						{
							c.i.value = "";
						}
					}
					okari = c.internali;

					// Style属性は不要
					if (XlsxBaseAttr.IsValid(c.s) == true)
					{
						c.s.value = "";
					}
				}
				// updated records that the main list was rewritten from searchTable;
				// SearchCalcChain clears it when it builds the table.
				this.updated = true;
			}

			return (this.SetDefaultElementData(entry, xml, namespaceURI));
		}
		#endregion

		#region internal int SearchCalcChain( sx, sy, sheetIndex,deleteMode, entryCell)	ColCell情報にIndex情報を埋め込む
		/// <summary>
		/// ColCell情報にIndex情報を埋め込む
		/// </summary>
		/// <param name="sx">対象セルの x位置(1 起算)</param>
		/// <param name="sy">対象セルの y位置(1 起算)</param>
		/// <param name="sheetIndex">対象セルの Sheet番号(1 起算)</param>
		/// <param name="deleteMode">検索後削除モード true=検索して削除する</param>
		/// <returns>見つからないならば-1, みつかったなら 元の砦の番号</returns>
		internal int SearchCalcChain(int sx, int sy, int sheetIndex, bool deleteMode,CT_c entryCell)
		{
			// 子ﾉｰﾄﾞ数を求める
			int maxCount = this.GetMainChildCount();

			// The table is built once, on the first call. An entry without i has internali 0 and
			// inherits the previous sheet: entries with i 1, none, 2 get internali 1, 1, 2 and
			// orgTblNo 0, 1, 2.
			if (this.sorted == false)
			{
				int okari = 0;
				for (int i = 0; i < maxCount; i++)
				{
					CT_c2 c = (CT_c2)this.mainNodeList[i];
					c.orgTblNo = i;

					// 続く i属性をｺﾋﾟｰする
					// 存在する時だけ仮i属性に記録する。ｵﾘｼﾞﾅﾙ i属性との矛盾が怖い。
					if (c.internali != 0)
					{
						okari = c.internali;
					}
					c.internali = okari;
					this.SortedAddChild(c, this.searchTable);
				}
				this.sorted = true;
				this.updated = false;
			}

			// The sheet check comes after the table is built, so even a call with sheetIndex below
			// 1 builds the table before returning -1.
			if (sheetIndex < 1)
			{
				return (-1);
			}

			CT_c2 key = new CT_c2();
			key.rx = sx;
			key.ry = sy;
			key.internali = sheetIndex;

			int idx = this.BinarySearch(key, SearchMode.FindOnly, this.searchTable);
			if (idx >= 0)
			{
				// 見つかったら、記憶つぼを調べる
				for (int i = 0; i < maxCount; i++)
				{
					// In delete mode, each matching entry is flagged deleted, given orgTblNo -1
					// and removed from searchTable, and the search repeats until none is left. Two
					// entries for sheet 1 B2 are therefore both removed and -1 is returned.
					// Outside delete mode, the first match returns its orgTblNo at once.
					CT_c2 c = (CT_c2)this.searchTable[idx];
					// 削除モードなら、削除してしまう
					if (deleteMode)
					{
						// 削除してしまう
						c.deleted = true;
						c.orgTblNo = -1;
						this.searchTable.RemoveAt(idx);
						this.SetModify();
					}

					// 次の重複を探す
					idx = this.BinarySearch(key, SearchMode.FindOnly, this.searchTable);
					if (idx < 0 || !deleteMode)
					{
						// 計算式を記録する
						if (entryCell != null)
						{
							// The formula cell is attached to the entry being returned, including
							// the last entry deleted in delete mode.
							c.formulaCell = entryCell;
						}

						// 見つかなかったので抜ける
						return (c.orgTblNo);
					}
				}
			}

			if (deleteMode)
			{
				return (-1);
			}

			// 追加要素を作る
			key = new CT_c2();
			key.r = new XlsxBaseAttr();
			key.i = new XlsxBaseAttr();
			key.SetParent(this, "c");
			key.rx = sx;
			key.ry = sy;
			key.internali = sheetIndex;
			key.r.value = (new XlsxShared.Cells(key.rx, key.ry)).GetName();
			key.i.value = sheetIndex.ToString();
			// The new entry is numbered maxCount, the main-list count before this addition, and
			// that number is returned.
			key.orgTblNo = maxCount;
			key.LearnAttribute("r", null, key.r, false);
			key.LearnAttribute("i", null, key.i, false);
			// 計算式を記録する
			if (entryCell != null)
			{
				key.formulaCell = entryCell;
			}
			this.SetModify();
			base.AddChild(key);
			// The entry goes into both the main list and searchTable, keeping the two in step for
			// SetElementData.
			this.SortedAddChild(key, this.searchTable);

			// コール元に教える
			return (maxCount);
		}
		#endregion

		// 比較関数
		#region internal override int ChildCompare(XlsxBase item1, XlsxBase item2)	比較関数
		/// <summary>
		/// 比較関数
		/// </summary>
		/// <param name="item1">比較元</param>
		/// <param name="item2">比較先</param>
		/// <returns>負:item1がitem2より小さい / 0:item1とitem2は同じ / 正:item1がitem2より大きい</returns>
		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			// Entries are ordered by sheet, then row, then column. On one sheet, C2 (rx 3, ry 2)
			// sorts before B3 (rx 2, ry 3) because the row difference 2 - 3 is negative.
			CT_c2 elm1 = item1 as CT_c2;
			CT_c2 elm2 = item2 as CT_c2;

			// ｼｰﾄ番号で不一致なら傷だ
			int res = elm1.internali - elm2.internali;
			if (res != 0)
			{
				return (res);
			}

			// 同じシート上なので Y位置を比較
			res = elm1.ry - elm2.ry;
			if (res != 0)
			{
				return (res);
			}

			// X位置
			return (elm1.rx - elm2.rx);
		}
		#endregion

	}

	#endregion
}

/*
 * Builds an object tree from worksheet XML, one object per element, as an XmlReader moves forward
 * through anchors, ActiveX controls, alternate content, formulas and data validations. Each
 * constructor that takes a reader sets the parent first and then calls GetElementData. That method
 * records the attributes, returns at once on a self-closing element, and otherwise reads children
 * up to the element's end tag, putting known names into typed fields or lists and passing every
 * other element to AppendDefaultNodeList. The alternate-content classes nest in a cycle:
 * CT_AlternateContent takes an mc:Choice, CT_Choice takes controls, and CT_controls takes a
 * further AlternateContent. CT_control also raises maxShapeId on the worksheet six parents up.
 */
using System;
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// Reads an anchor position element whose col, colOff, row and rowOff children carry integer
	/// text, and keeps both the raw child nodes and their parsed integers.
	/// </summary>
	internal class CT_Alt_from : XlsxBase
	{
		internal CT_COMMON_has_int_only col;

		internal CT_COMMON_has_int_only colOff;

		internal CT_COMMON_has_int_only row;

		internal CT_COMMON_has_int_only rowOff;

		/// <summary>
		/// Integer copy of the four position children, written only at the end of GetElementData;
		/// the raw child objects stay in the four fields above.
		/// </summary>
		private XlsxDrawRect rc = new XlsxDrawRect();

		/// <summary>
		/// CT_Alt_from クラスのコンストラクタです。
		/// </summary>
		public CT_Alt_from()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_Alt_from(System.Xml.XmlReader reader, XlsxBase parent)
		{
			// The parent is set before parsing because children created during the parse get this
			// object as their parent, and CT_control walks that parent chain while it is still
			// being read.
			this.SetParent(parent);
			GetElementData(reader);
		}

		#region メモリ管理
		/// <summary>
		/// リソースを解放する
		/// </summary>
		/// <param name="disposing">マネージ リソースとアンマネージ リソースを解放する場合は true を、アンマネージ リソースだけを解放する場合は false を設定します。</param>
		/// <remarks>デストラクタ（ファイナライザ）から Dispose を呼ぶ場合は disposing を必ず false にすること。</remarks>
		protected override void Dispose(bool disposing)
		{
			// まだ多重 Dispose でないかどうかを確認する
			if (!disposed)
			{
				// デストラクタ(ファイナライザ) 以外でここまで来ると disposing は引数の通り true
				// デストラクタ(ファイナライザ) から来ると disposing は false
				if (disposing)
				{
					// マネージ リソースの解放処理
					col = null;
					colOff = null;
					row = null;
					rowOff = null;
				}
			}
			// 親クラスの Dispose() を呼ぶ
			base.Dispose(disposing);
		}
		#endregion

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// Follows the reading pattern used throughout this document: remember the node name,
			// collect the attributes, and stop early on an empty element. Otherwise it walks the
			// children until the closing tag, then converts the four position values to integers.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				// i caches AttributeCount once, and ix indexes the attributes in document order;
				// this element has no typed attributes, so each one goes to LearnAttribute.
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				// MoveToAttribute leaves the reader on the last attribute, so it must return to
				// the element before IsEmptyElement and Read are used; otherwise those calls would
				// act on the attribute node.
				reader.MoveToElement();
			}
			// A self-closing element has no end tag, so reading on would enter the following
			// siblings and consume them as children until the parent's end tag stopped the loop.
			if (reader.IsEmptyElement)
				return true;
			// The loop stops at the first EndElement it meets. Each child handler must therefore
			// leave the reader at or past that child's own end tag, or this element would end
			// early. Text, comments and other non-element nodes are skipped.
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					// Names are compared with their prefix exactly, so only the "xdr:" forms are
					// recognised; the same child under another prefix falls to the default branch.
					switch(reader.Name)
					{
						case "xdr:col":
							GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref col, reader);
							break;
						case "xdr:colOff":
							GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref colOff, reader);
							break;
						case "xdr:row":
							GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref row, reader);
							break;
						case "xdr:rowOff":
							GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_COMMON_has_int_only>(ref rowOff, reader);
							break;
						default:
							// Unrecognised children are kept rather than dropped; the -1 position
							// is the same value that GetDefaultElementData treats as "append at
							// the end".
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}
			// int.TryParse writes 0 when it fails, so a value such as "12" gives rc.col = 12,
			// while "x" or a null nodeValue gives 0. A child that never appeared leaves its rc
			// field as it was.
			if (col != null) int.TryParse(col.nodeValue, out rc.col);
			if (colOff != null) int.TryParse(colOff.nodeValue, out rc.colOff);
			if (row != null) int.TryParse(row.nodeValue, out rc.row);
			if (rowOff != null) int.TryParse(rowOff.nodeValue, out rc.rowOff);
			return true;
		}
	}

	/// <summary>
	/// Holds the from and to positions of an anchored object. It does not override GetElementData,
	/// so its reader constructor runs the inherited version from XlsxBase, and the child walk below
	/// happens only when GetDefaultChildElementData is called.
	/// </summary>
	internal class CT_AlternateContentBase : XlsxBase
	{
		internal CT_Alt_from from;

		internal CT_Alt_from to;

		/// <summary>
		/// CT_AlternateContentBase クラスのコンストラクタです。
		/// </summary>
		public CT_AlternateContentBase()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_AlternateContentBase(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// 既定の子ノードとして要素データを取得し、childNodeList に追加します
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <param name="customClass">置いておきたいリストアイテムのクラス</param>
		/// <param name="insertPosition">childNodeList への挿入位置。</param>
		/// <param name="insertNext">true にすると insertPosition の次に挿入する。</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal bool GetDefaultElementData(System.Xml.XmlReader reader, CT_AlternateContentBase customClass, int insertPosition, bool insertNext)
		{
			// Constructing the instance with this reader already runs its GetElementData, and the
			// new object is attached with this as its parent before it is placed in childNodeList.
			CT_AlternateContentBase insertClass = new CT_AlternateContentBase(reader, this);
			insertClass.customClass = customClass;
			// A non-negative position moves one place on when insertNext is set. For example,
			// position 2 with insertNext becomes 3: with 5 children the new node is inserted at 3,
			// and with 3 children it is appended.
			if (insertPosition >= 0)
			{
				if ( insertNext )
					++insertPosition;
			}
			// Negative positions, including the -1 passed by the parsers above, and positions at
			// or beyond Count append, so Insert is never given an index outside the list.
			if (insertPosition < 0 || insertPosition >= childNodeList.Count)
				childNodeList.Add(insertClass);
			else
				childNodeList.Insert(insertPosition, insertClass);
			// Only a node without a custom class also reads the anchor, from and to children. It
			// continues on the same reader from wherever construction left it.
			if (customClass == null)
				insertClass.GetDefaultChildElementData(reader);
			// From here on, insertClass refers to the custom object, so the node value below is
			// stored there and not on the node added to childNodeList.
			if (customClass != null)
				insertClass = customClass;
			// reader.Value is taken from whatever node the reader is on after the child reads
			// above, not necessarily the element that started this call.
			if (reader != null && reader.Value != null)
				insertClass.nodeValue = reader.Value;
			// The result is always true; failures inside the reads come out as exceptions rather
			// than as a false return.
			return true;
		}

		/// <summary>
		/// 既定の子ノードの要素データを取得します
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal bool GetDefaultChildElementData(System.Xml.XmlReader reader)
		{
			// Same reading pattern as the other parsers. Anchors are collected as list children,
			// and from and to are accepted with or without the "xdr:" prefix.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}
			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch(reader.Name)
					{
						// Both anchor kinds are parsed with CT_twoCellAnchor and added as repeated
						// children rather than stored in a field, so any number of each can occur.
						case "xdr:twoCellAnchor":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_twoCellAnchor>(reader);
							break;
						case "xdr:oneCellAnchor":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_twoCellAnchor>(reader);
							break;
						// The prefixed and unprefixed spellings fill the same field, so either
						// form of from lands in from, and either form of to lands in to.
						case "xdr:from":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_Alt_from>(ref from, reader);
							break;
						case "from":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_Alt_from>(ref from, reader);
							break;
						case "xdr:to":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_Alt_from>(ref to, reader);
							break;
						case "to":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_Alt_from>(ref to, reader);
							break;
					default:
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}
			return true;
		}
	}

	/// <summary>
	/// 大型の Web コンテンツを指定の Office アプリケーションに貼り付けたときに、Web コンテンツによって Microsoft Office アプリケーション標準の視覚体験が妨げられないようにする
	/// </summary>
	internal class CT_AlternateContent : CT_AlternateContentBase
	{
		internal CT_AlternateContentBase alternateContentBase;

		internal CT_Choice choice;

		/// <summary>
		/// CT_AlternateContent クラスのコンストラクタです。
		/// </summary>
		public CT_AlternateContent()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_AlternateContent(System.Xml.XmlReader reader, XlsxBase parent)
		{
			// The implicit base() call does no parsing, so only this class's GetElementData reads
			// the element, and it reads it once.
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// Only the Choice branch gets a typed field; every other child element goes through
			// the default list.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}
			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch(reader.Name)
					{
						// The match needs the exact "mc:" prefix; a Choice element written with
						// another prefix is kept as a default node instead.
						case "mc:Choice":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_Choice>(ref choice, reader);
							break;
						default:
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}
			return true;
		}
	}

	/// <summary>
	/// 大型の Web コンテンツを指定の Office アプリケーションに貼り付けたときに、Web コンテンツによって Microsoft Office アプリケーション標準の視覚体験が妨げられないようにする
	/// </summary>
	internal class CT_Choice : CT_AlternateContent
	{
		internal CT_control control;

		/// <summary>
		/// CT_controls クラスを格納します。
		/// </summary>
		internal CT_controls controls;

		internal CT_twoCellAnchor twoCellAnchor;
		internal CT_twoCellAnchor oneCellAnchor;
		/// <summary>
		/// CT_Choice クラスのコンストラクタです。
		/// </summary>
		public CT_Choice()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_Choice(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// Recognises controls and control without a prefix and twoCellAnchor only with "xdr:".
			// Each goes into its single field, and any other element goes to the default list.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}
			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "controls":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_controls>(ref controls, reader);
							break;
						case "control":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_control>(ref control, reader);
							break;
						case "xdr:twoCellAnchor":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_twoCellAnchor>(ref twoCellAnchor, reader);
							break;
						default:
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}
			return true;
		}
	}

	/// <summary>
	/// 大型の Web コンテンツを指定の Office アプリケーションに貼り付けたときに、Web コンテンツによって Microsoft Office アプリケーション標準の視覚体験が妨げられないようにする
	/// </summary>
	internal class CT_Fallback : CT_AlternateContent
	{
		/// <summary>
		/// CT_Fallback クラスのコンストラクタです。
		/// </summary>
		public CT_Fallback()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_Fallback(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// Has no typed fields: it keeps the attributes through LearnAttribute and every child
			// element through AppendDefaultNodeList, so its content is held but not interpreted.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}
			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					AppendDefaultNodeList(reader, null, -1, false);
				}
			}
			return true;
		}
	}

	/// <summary>
	/// ActiveX コントロールの制御範囲を決定します。このコントロールはワークシートグラフィクスの制御に必要になります。さらに、このコントロールは Office アプリケーションに指定された互換アートを含みます。
	/// </summary>
	internal class CT_control : CT_Choice
	{
		/// <summary>
		/// この属性は互換性のためだけに必要になります。この情報ははドキュメント内のオブジェクトを保有する id によって照合されます。値が 1024 より大きい形状は id が 1|1024 であるか、等のように計算されます。1024 は最小形状の id です。
		/// </summary>
		internal XlsxBaseAttr shapeId;

		/// <summary>
		/// CT_control クラスのコンストラクタです。
		/// </summary>
		public CT_control()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_control(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// Only the shapeId attribute gets special handling; the children are all kept as
			// default nodes.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					switch(reader.Name)
					{
						case "shapeId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref shapeId, reader);
							// The value is parsed again as an integer after it has been stored.
							// This parse sits outside the try below, so a shapeId that is not an
							// integer ends parsing with an exception.
							int readid = int.Parse(reader.Value);
							try
							{
								// The object six parents up is expected to be the worksheet, which
								// keeps the largest shape id seen: with maxShapeId 1025, a readid
								// of 1030 raises it to 1030, while 1024 leaves it at 1025. A null
								// ancestor or a wrong type throws inside the try, and the empty
								// catch skips the update without stopping the parse.
								if (((CT_worksheet)this.parent.parent.parent.parent.parent.parent).maxShapeId < readid)
									((CT_worksheet)this.parent.parent.parent.parent.parent.parent).maxShapeId = readid;
							}
							catch { }
							break;
						default:
							LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}
			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					AppendDefaultNodeList(reader, null, -1, false);
				}
			}
			return true;
		}
	}

	/// <summary>
	/// ActiveX コントロールビューの制御範囲を決定します。
	/// </summary>
	internal class CT_controls : CT_Choice
	{

		internal CT_AlternateContent alternateContent;

		/// <summary>
		/// CT_controls クラスのコンストラクタです。
		/// </summary>
		public CT_controls()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_controls(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// A nested AlternateContent element is parsed as CT_AlternateContent, which can itself
			// contain a Choice holding controls again. Deeply nested markup therefore turns into
			// recursion through these classes.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}
			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch(reader.Name)
					{
						case "mc:AlternateContent":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_AlternateContent>(ref alternateContent, reader);
							break;
						case "AlternateContent":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_AlternateContent>(ref alternateContent, reader);
							break;
						default:
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}
			return true;
		}
	}

	internal class CT_formula : XlsxBase
	{
		/// <summary>
		/// セルに数式を入力する
		/// </summary>
		internal CT_xm_f xm_f;

		/// <summary>
		/// CT_formula クラスのコンストラクタです。
		/// </summary>
		public CT_formula()
		{
		}
		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_formula(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// Besides the f child, this element keeps its own text in nodeValue. Each text or
			// whitespace node overwrites the one before, so the last such node read wins.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Text ||
					reader.NodeType == System.Xml.XmlNodeType.Whitespace ||
					reader.NodeType == System.Xml.XmlNodeType.SignificantWhitespace)
					nodeValue = reader.Value;
				else if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch(reader.Name)
					{
						// Both the "xm:f" and bare "f" spellings fill the same field, so a later
						// one is passed to the helper with the field already set.
						case "xm:f":
							GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_xm_f>(ref xm_f, reader);
							break;
						case "f":
							GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<CT_xm_f>(ref xm_f, reader);
							break;
						default:
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			} // end while

			return true;
		}
	}

	internal class CT_dataValidations : XlsxBase
	{
		/// <summary>
		/// ユーザーがこの値の範囲以外の値をはじく際に使用するメッセージを作成する
		/// </summary>
		internal CT_dataValidation dataValidation;

		/// <summary>
		/// CT_dataValidations クラスのコンストラクタです。
		/// </summary>
		public CT_dataValidations()
		{
		}
		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_dataValidations(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// A container for validation rules; its attributes are only learned, and its children
			// are collected as a list.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch(reader.Name)
					{
						// Unprefixed and "x14:" rules are both read as CT_dataValidation list
						// children. The single dataValidation field is not passed to the helper
						// here.
						case "dataValidation":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_dataValidation>(reader);
							break;
						case "x14:dataValidation":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_dataValidation>(reader);
							break;
						default:
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			} // end while

			return true;
		}
	}

	internal class CT_dataValidation : XlsxBase
	{
		/// <summary>
		/// データ入力の種類を指定します
		/// </summary>
		internal XlsxBaseAttr type;
		/// <summary>
		/// 条件式の動作を定義します
		/// </summary>
		internal XlsxBaseAttr _operator;
		/// <summary>
		/// 空白を許可するかどうかの設定
		/// </summary>
		internal XlsxBaseAttr allowBlank;
		/// <summary>
		/// セルポップアップのメモ表示が利用される場合に表示される
		/// </summary>
		internal XlsxBaseAttr showInputMessage;
		/// <summary>
		/// ValidationExpression 属性で指定された入力値がバリデーション要件に合致していないときに表示するダイアログボックスを指定する
		/// </summary>
		internal XlsxBaseAttr showErrorMessage;
		/// <summary>
		/// エラーダイアログボックス用のタイトル
		/// </summary>
		internal XlsxBaseAttr errorTitle;
		/// <summary>
		/// エラー文章
		/// </summary>
		internal XlsxBaseAttr error;
		/// <summary>
		/// メモ表示用のタイトル
		/// </summary>
		internal XlsxBaseAttr promptTitle;
		/// <summary>
		/// メモ表示内容
		/// </summary>
		internal XlsxBaseAttr prompt;
		/// <summary>
		/// 指定された条件が適用される範囲
		/// </summary>
		internal XlsxBaseAttr sqref;
		/// <summary>
		/// この数式は条件で使われる
		/// </summary>
		internal CT_formula formula1;
		/// <summary>
		/// この数式は条件で使われる
		/// </summary>
		internal CT_formula formula2;
		/// <summary>
		/// 指定された条件が適用される範囲
		/// </summary>
		internal CT_xm_sqref xm_sqref;

		/// <summary>
		/// CT_dataValidation クラスのコンストラクタです。
		/// </summary>
		public CT_dataValidation()
		{
		}

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_dataValidation(System.Xml.XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}

		/// <summary>
		/// XML 定義ファイルから要素データを取得する
		/// </summary>
		/// <param name="reader">要素内部から読み込む XmlReader</param>
		/// <returns>成功：true, 失敗：false</returns>
		internal override bool GetElementData(System.Xml.XmlReader reader)
		{
			// Ten known attributes go into their own fields, and the rest are learned generically.
			// The XML name "operator" maps to _operator because operator is a C# keyword.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					switch (reader.Name)
					{
						case "type":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref type, reader);
							break;
						case "operator":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref _operator, reader);
							break;
						case "allowBlank":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref allowBlank, reader);
							break;
						case "showInputMessage":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref showInputMessage, reader);
							break;
						case "showErrorMessage":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref showErrorMessage, reader);
							break;
						case "errorTitle":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref errorTitle, reader);
							break;
						case "error":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref error, reader);
							break;
						case "promptTitle":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref promptTitle, reader);
							break;
						case "prompt":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref prompt, reader);
							break;
						case "sqref":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sqref, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement)
				return true;
			while(reader.Read())
			{
				if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
					break;
				// 子ノードがない場合
				if (reader.NodeType == System.Xml.XmlNodeType.Text ||
					reader.NodeType == System.Xml.XmlNodeType.Whitespace ||
					reader.NodeType == System.Xml.XmlNodeType.SignificantWhitespace)
					nodeValue = reader.Value;
				else if (reader.NodeType == System.Xml.XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						// "formula1" and "x14:formula1" share formula1, and "xm:sqref" and
						// "xm_sqref" share xm_sqref. Any other formula spelling goes to the
						// default list.
						case "formula1":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_formula>(ref formula1, reader);
							break;
						case "formula2":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_formula>(ref formula2, reader);
							break;
						case "x14:formula1":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_formula>(ref formula1, reader);
							break;
						case "xm:sqref":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_xm_sqref>(ref xm_sqref, reader);
							break;
						case "xm_sqref":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_xm_sqref>(ref xm_sqref, reader);
							break;
						default:
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			} // end while

			return true;
		}
	}
}

/*
 * Reads the auto-filter part of a sheet: the filtered range, one filter column with its colId, a
 * filters element, and its list of filter values. Each class records attributes, returns early on
 * a self-closing element, and reads children up to its end tag, sending unknown elements to
 * AppendDefaultNodeList. CT_filter also rewrites its val attribute after reading it, replacing
 * each ampersand, apostrophe and double quote with its XML entity text.
 */
namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 単一のフィルター値を表します。このフィルター値は完全な文字列値か、数値のグループ（日付、時間、または両方を含むタイムスタンプとして表示されます）のいずれかとなります。
	/// </summary>
	internal class CT_filter : XlsxBase
	{
		/// <summary>
		/// フィルターの値を取得または設定します
		/// </summary>
		internal XlsxBaseAttr val;

		/// <summary>
		/// CT_filter クラスのコンストラクタです。
		/// </summary>
		public CT_filter() { }

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_filter(System.Xml.XmlReader reader, XlsxBase parent)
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
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					switch(reader.Name)
					{
						case "val":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref val, reader);
							break;
						default:
							LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}
			// First pass: count the extra characters the escaping needs. "&amp;" adds 4
			// characters, while "&apos;" and "&quot;" add 5 each, because each replaces one
			// character. An invalid val gives length 0 and is left alone.
			int alen = XlsxBaseAttr.IsValid(val) ? val.value.Length : 0;
			int xlen = 0;
			for (int i = 0 ; i < alen ; i++)
			{
				int c = val.value[i];
				switch (c)
				{
					case '&':
						xlen += 4;
						break;
					case '\'':
						xlen += 5;
						break;
					case '"':
						xlen += 5;
						break;
				}
			}

			// The buffer is only rebuilt when something needs escaping. For example, "A&B" has
			// alen 3 and xlen 4, so the buffer holds 7 characters and the result is "A&amp;B".
			if (xlen > 0)
			{
				int pos = 0;
				char[] a = new char[alen + xlen];
				for (int i = 0 ; i < alen ; i++, pos++)
				{
					a[pos] = val.value[i];
					switch (a[pos])
					{
						case '&' :
							string s = "&amp;";
							// The entity overwrites the character just copied at pos, then pos
							// moves past the rest of the entity; the loop's own pos++ steps over
							// the last character.
							s.CopyTo(0, a, pos, s.Length);
							pos += 4;
							break;
						case '\'' :
							s = "&apos;";
							s.CopyTo(0, a, pos, s.Length);
							pos += 5;
							break;
						case '\"' :
							s = "&quot;";
							s.CopyTo(0, a, pos, s.Length);
							pos += 5;
							break;
					}
				}
				// After the loop, pos equals alen + xlen, so the whole buffer becomes the new
				// value; in the "A&B" case pos ends at 7.
				val.value = new string(a, 0, pos);
			}
			// The escaping runs before this check, so a self-closing filter element still has its
			// val rewritten.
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
	/// オートフィルター機能を使って非表示にする行を決める、データ値のセットが含まれます。
	/// </summary>
	internal class CT_filters : XlsxBase
	{
		/// <summary>
		/// 個々のフィルター値を表すフィルターのリストです
		/// </summary>
		internal CT_filter filter;

		/// <summary>
		/// CT_filters クラスのコンストラクタです。
		/// </summary>
		public CT_filters() { }

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_filters(System.Xml.XmlReader reader, XlsxBase parent)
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
						case "filter":
							// Each filter is a list child, so all the values of one filters
							// element are kept in order.
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_filter>(reader);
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
	/// オートフィルター機能を使って非表示にする行を決める、列ベースの全条件が含まれます。
	/// </summary>
	internal class CT_filterColumn : XlsxBase
	{
		/// <summary>
		/// フィルターのターゲット値を含む、表の保有する列
		/// </summary>
		internal XlsxBaseAttr colId;

		/// <summary>
		/// オートフィルター機能を使って非表示にする行を決める、データ値のセットが含まれます。
		/// </summary>
		internal CT_filters filters;

		/// <summary>
		/// CT_filterColumn クラスのコンストラクタです。
		/// </summary>
		public CT_filterColumn() { }

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_filterColumn(System.Xml.XmlReader reader, XlsxBase parent)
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
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					switch(reader.Name)
					{
						// colId is the only typed attribute; the rest are learned generically.
						case "colId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref colId, reader);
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
					switch(reader.Name)
					{
						case "filters":
							// The single filters child is kept in a field; any other child element
							// goes to the default list.
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_filters>(ref filters, reader);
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
	/// オートフィルター機能を使って非表示にする行を決める、列ベースの全条件が含まれます。
	/// </summary>
	internal class CT_SHEET_autoFilter : XlsxBase
	{
		/// <summary>
		/// オートフィルター機能が適用されているデータの範囲
		/// </summary>
		internal XlsxBaseAttr reference;

		/// <summary>
		/// オートフィルターを通して適用された再度の条件を指定する、オートフィルター機能の設定構造
		/// </summary>
		internal CT_filterColumn filterColumn;

		/// <summary>
		/// CT_SHEET_autoFilter クラスのコンストラクタです。
		/// </summary>
		public CT_SHEET_autoFilter() { }

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_SHEET_autoFilter(System.Xml.XmlReader reader, XlsxBase parent)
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
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					switch(reader.Name)
					{
						// The XML attribute "ref" is stored in reference because ref is a C#
						// keyword.
						case "ref":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref reference, reader);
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
					switch(reader.Name)
					{
						case "filterColumn":
							// Only one filterColumn is held in the field; the helper receives the
							// field already set if another filterColumn element follows.
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_filterColumn>(ref filterColumn, reader);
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
}

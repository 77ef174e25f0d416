/*
 * Holds one custom property. The fmtid, pid, name and linkTarget attributes are read into fields,
 * and every child element goes to the default node list. When the first child's name starts with
 * "vt:", that child is mirrored into tag and txt. SetData changes tag and txt and marks the node
 * modified, and SetElementData then copies them back onto that first child before the default
 * write. An unmodified node is written exactly as it was read.
 */
namespace JalvoRia.Xlsx
{
	#region CT_property
	// ﾄﾟECMA-376_2006(ja-JP).pdf P[-1996] 
	// CT_property
	// extA
	//			fmtid
	//			pid
	// extA_pid
	// extA_lpstr
	//			name	
	// extA_val
	//			linkTarget	stringzn
	// 
	// 
	// 	fmtid:ECMA-376_2006(ja-JP).pdf P[-3084]
	// 	pid ECMA-376_2006(ja-JP).pdf P[-3077]
	internal class CT_property : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr fmtid;	// ST_Guid
		internal XlsxBaseAttr pid;
		internal XlsxBaseAttr name;	// stringJp[-192]
		internal XlsxBaseAttr linkTarget;	// stringJp[-192]

		// original
		internal CT_vt vt;  // 型仕様 追加
		/// <summary>
		/// tag is the qualified name of the value element, such as "vt:lpwstr", and txt is that
		/// element's value.
		/// </summary>
		internal string tag;   // 型仕様　追加
		internal string txt;   // 型仕様　追加

							   //	オーバーライドメソッド
		#region public CT_property()	コントラクタ
		public CT_property()
		{
		}
		#endregion
		#region public CT_property(System.Xml.XmlReader reader, XlsxBase parent)	コンストラクタ
		public CT_property(System.Xml.XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}
		#endregion
		#region protected override void Dispose(bool disposing)	デストラクタ
		protected override void Dispose(bool disposing)
		{
			// Only the first explicit Dispose clears vt; base.Dispose runs every time.
			if (!this.disposed)
			{
				if (disposing)
				{
					// ｻﾞしたい処理
					this.vt = null;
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
						case "fmtid":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.fmtid, reader);
							break;

						case "pid":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.pid, reader);
							break;

						case "name":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.name, reader);
							break;

						case "linkTarget":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.linkTarget, reader);
							break;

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
					// この要素を子ｸﾗｽとして載せていく
					base.AppendDefaultNodeList(reader);
				}
			}

			// xsd:any属性 ECMA-376_2006(ja-JP).pdf P[-2847]
			// (1)子どもが存在すれば要素リストの先頭(0)要素が該当
			if (this.childNodeList.Count > 0)
			{
				// Only the first child is examined. If it is <vt:lpwstr>, tag becomes "vt:lpwstr"
				// and txt gets that child's nodeValue. A first child with another prefix leaves
				// tag and txt as they were.
				XlsxBase temp = this.childNodeList[0];
				if (string.Compare(temp.nodeName, 0, "vt:", 0, 3) == 0)
				{
					this.tag = temp.nodeName;
					this.txt = temp.nodeValue;
				}
			}
			return (true);
		}
		#endregion
		#region internal override bool SetElementData(XlsxXml xml, string namespaceURI)	要素データ書き込み
		/// <summary>
		/// 要素データ書き込み
		/// </summary>
		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{

			// 変更がなければ戻る
			if (this.modify == false)
			{
				// Without a change, the tree is written as it was read and tag and txt are not
				// used.
				return (this.SetDefaultElementData(xml, namespaceURI));
			}

			// xsd:any属性 ECMA-376_2006(ja-JP).pdf P[-2847]
			//	(1)子どもが存在すれば要素リストの先頭(0)要素が該当
			if (childNodeList.Count > 0)
			{
				// The first child is renamed and revalued in place. When there is no child, this
				// method does not write tag and txt anywhere.
				XlsxBase temp = childNodeList[0];
				if (temp != null)
				{
					temp.nodeName = this.tag;
					temp.nodeValue = this.txt;
				}
			}

			// DefaultのElementData書き込みを呼ぶ 

			return (this.SetDefaultElementData(xml, namespaceURI));
		}
		#endregion

		// ECMA-376_2006(ja-JP).pdf P[-1886] 
		// property 要素 (カスタム プロパティ値)
		// CT_property 型
		//	fmtid	Interop-FormaT-IDentifers
		//	pid 
		//	name 
		//	linkTarget 

		// tag, txtは別途設定必要、
		// 設定なければ tagは "vt:lpwstr"
		#region internal bool SetData(string data, string t)	カスタムプロパティデータ設定(記述)
		/// <summary>
		///  カスタムプロパティデータ設定
		/// </summary>
		internal bool SetData(string data, string t)
		{
			// A null or empty t falls back to "vt:lpwstr". For example, SetData("abc", null) gives
			// tag "vt:lpwstr" and txt "abc".
			string dt = "vt:lpwstr";
			if (!string.IsNullOrEmpty(t))
				dt = t;
			this.tag = dt;
			this.txt = data;
			// Setting modify makes the next SetElementData copy tag and txt onto the first child.
			this.SetModify();	// データは記述modify要素扱いとする
			return (true);
		}
		#endregion
			
	}

	#endregion
}

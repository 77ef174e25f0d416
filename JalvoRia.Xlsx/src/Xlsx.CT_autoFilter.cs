/*
 * Reads an autoFilter element. The ref attribute is stored in reference and any other attribute
 * goes to LearnAttribute. Every child element, whatever its name, is placed on the default node
 * list. A self-closing element returns right after the attributes; otherwise reading stops at the
 * first end tag at this level.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	#region CT_AutoFilter
	// CT_AutoFilter	AutoFilter の設定
	// attr
	//		ref
	internal class CT_autoFilter : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr reference;

		//	オーバーライドメソッド
		#region public CT_autoFilter()	コントラクタ
		public CT_autoFilter()
		{
		}
		#endregion
		#region public CT_autoFilter(XmlReader reader, XlsxBase parent)	コンストラクタ
		/// <summary>
		/// The parent is linked before GetElementData runs.
		/// </summary>
		public CT_autoFilter(XmlReader reader,XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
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
						case "ref":
							// The XML name ref maps to the field reference because ref is a C#
							// keyword.
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.reference, reader);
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
					this.AppendDefaultNodeList(reader);
				}
			}

			// Always returns true, whether or not any child was found.
			return (true);
		}
		#endregion


	}
	#endregion
}

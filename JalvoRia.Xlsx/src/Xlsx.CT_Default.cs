/*
 * Represents one Default entry of the content-types part, which pairs a file extension with a
 * content type. The reader constructor links the node to its parent and then reads the element at
 * the reader's position. Extension and ContentType go into their own fields, and every other
 * attribute goes to LearnAttribute with its name and value. No child nodes are read.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	#region CT_Default
	// ECMA-376_2006(ja-JP).pdf P[-3999] 
	// CT_Default	コンテンツ タイプ名前空間の Relationship および Override 部分を定義する。
	// attr
	//		Extension
	//		ContentType

	internal class CT_Default : XlsxBase
	{
		//==============================
		// attribute要素
		internal XlsxBaseAttr extension;
		internal XlsxBaseAttr contentType;

		//	オーバーライドメソッド
		#region public CT_Default()	コントラクタ
		public CT_Default()
		{
		}
		#endregion
		#region public CT_Default(System.Xml.XmlReader reader, XlsxBase parent)	コンストラクタ
		public CT_Default(System.Xml.XmlReader reader, XlsxBase parent)
		{
			// The parent is linked before parsing. The node name is left null here because
			// SetOriginalNodeName takes it from the reader.
			this.SetParent(parent, null);
			this.GetElementData(reader);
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
						case "Extension":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.extension, reader);
							break;

						case "ContentType":
							base.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.contentType, reader);
							break;

						default:
							// 上記で扱わなかった属性を記憶する。
							this.LearnAttribute(reader.Name, reader.Value, null, false);
							break;
					}
				}
				// Moves the reader from the last attribute back to the element, so the caller's
				// loop continues from this element.
				reader.MoveToElement();
			}
			// ｻﾌﾞ関数は無い

			return (true);
		}
		#endregion
	}

	#endregion
}

/*
 * Holds the content-types part of the package and lets callers add and look up its entries.
 * Parsing keeps all attributes through LearnAttribute and sends Override children through the
 * child-array helper. Each Default child is built directly and added both to the default node list
 * and to deleteTable. CreateOverride and CreateDefault add new entries without a reader and mark
 * the tree modified, and SearchOverrideName scans the main list for a part name. Writing is handed
 * to SetDefaultElementData.
 */
using System;
using System.Xml;

namespace JalvoRia.Xlsx
{
	#region CT_Types
	// ECMA-376_2006(ja-JP).pdf P[-4007] 
	// CT_Types	パッケージ内のパーツに対して適用さコンテンツ、および、
	//	初期設定により提供されるコンテンツパーツに対して適用さコンテンツを識別するうｮ
	//	インメモリ表現。
	// extA
	// 		1..∞
	// 		Default コンテンツ タイプの Base、拡張子別の既定の登録を定義する。
	// 		1..∞
	// 		Override オーバーライドされる Base、コンテンツ タイプの拡張子登録を定義する。

	// ECMA-376_2006(ja-JP).pdf P[-3029] 
	// space
	//		xml:space属性のコメント規約 ECMA-376_2006(ja-JP).pdf P[-3034]	
	//		default... preserve(可能) 内容の保存可能 ECMA-376_2006(ja-JP).pdf P[-3047]
	//		保存可能　ECMA-376_2006(ja-JP).pdf P[-3028]

	internal class CT_Types : XlsxBase
	{
		//	オーバーライドメソッド
		#region public CT_Types()	コントラクタ
		public CT_Types()
		{
		}
		#endregion
		#region public CT_Types(System.Xml.XmlReader reader)	コンストラクタ
		/// <summary>
		/// The parent argument defaults to null for callers that have none.
		/// </summary>
		public CT_Types(System.Xml.XmlReader reader, XlsxBase parent = null)
		{
			this.SetParent(parent, null);
			this.GetElementData(reader);
		}
		#endregion

		//==============================
		// element要素
		internal XlsxDeleteTable deleteTable = new XlsxDeleteTable();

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
					CT_Default ct_dflt = null;
					switch (reader.Name)
					{
						case "Override":
							base.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_Override>(reader);
							break;

						case "Default":
							// Building the CT_Default here lets the same object be passed both to
							// AppendDefaultNodeList and to deleteTable.
							ct_dflt = new CT_Default(reader, this);
							base.AppendDefaultNodeList(reader, ct_dflt);
							// deleteTable receives every CT_Default this class creates, whether
							// parsed or made by CreateDefault.
							this.deleteTable.Add(ct_dflt);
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
			// DefaultのElementData書き込みを呼ぶ 
			return (this.SetDefaultElementData(entry, xml, namespaceURI));
		}
		#endregion


		// シート１とかシート２の記述が増えたりするなら必要 
		#region internal CT_Override CreateOverride(string partName, string contentType)	子要素作成
		internal CT_Override CreateOverride(string partName, string contentType)
		{

			CT_Override resultData = new CT_Override();
			// The node name Override is given explicitly because there is no reader to take it
			// from.
			resultData.SetParent(this, "Override");

			// 属性生成
			resultData.partName = new XlsxBaseAttr();
			resultData.contentType = new XlsxBaseAttr();

			resultData.partName.value = partName;
			resultData.contentType.value = contentType;

			// On creation, each attribute is registered by its attribute object with a null value
			// and true as the last argument. Parsed attributes instead pass the raw value, no
			// object and false.
			resultData.LearnAttribute("PartName", null, resultData.partName, true);
			resultData.LearnAttribute("ContentType", null, resultData.contentType, true);

			base.AddChild(resultData);

			// The modify flag is set on this types node itself, while CreateDefault sets it on the
			// new child.
			this.SetModify();

			return (resultData);
		}
		#endregion

		// ECMA-376_2006(ja-JP).pdf P[-4776] T.1-32  Content types in the OPC produced for Excel applications
		// officedocument\relationships の略が officedocumentになって入る
		// Normative Type Names
		// WORDPROCESSING_NTN wordprocessingml
		// PRESENTATION_NTN presentationml
		// SPREADSHEET_NTN spreadsheetml
		// VML_NTN = “vml” CHART_NTN = “drawingml.chart” DIAGRAM_NTN = “drawingml.diagram”
		// COMMENTS = “ms-excel.comments”
		// DRAWING = “ms-excel.drawing+xml”
		// VML_DRAWING = “vnd.openxmlformats-officedocument.vmlDrawing”
		// SPREADSHEET_DRAWING = “vnd.openxmlformats-officedocument.drawing+xml”
		// CHART_DRAWING = “vnd.openxmlformats-officedocument.drawingml.chart+xml”
		// DIAGRAM_DRAWING_FIRST = “vnd.openxmlformats-officedocument.drawingml.diagramData+xml”
		// PRESENTATIONML_SLIDE = “vnd.openxmlformats-officedocument.presentationml.slide+xml”
		// SMARTART_QUICKSTYLE = “vnd.openxmlformats-officedocument.drawingml.diagramStyle+xml”
		// SMARTART_COLORS = “vnd.openxmlformats-officedocument.drawingml.diagramColors+xml”

		internal CT_Override CreateOverrideOfficedocument(string partName, string contentType)
		{
			// The switch matches the suffix exactly, so callers pass it with its leading dot. For
			// example, ".spreadsheetml.worksheet+xml" becomes
			// "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml", and
			// ".controlproperties+xml" becomes "application/vnd.ms-excel.controlproperties+xml".
			switch (contentType)
			{
				case (".controlproperties+xml"):
					return (this.CreateOverride(partName, string.Format("application/vnd.ms-excel{0}", contentType)));

				default:
					return (this.CreateOverride(partName, string.Format("application/vnd.openxmlformats-officedocument{0}", contentType)));
			}
		}


		#region internal CT_Default CreateDefault(string extension, string contentType, bool replaceMode)	子要素作成
		internal CT_Default CreateDefault(string extension, string contentType, bool replaceMode = false)
		{
			// 拡張子で検索（このCT_Typesにある要素のスキャン）し、同じものを探す
			if (replaceMode == true)
			{
				// With replaceMode set, an entry whose Extension equals the given one under a
				// case-sensitive compare has only its ContentType replaced and is returned. No
				// second Default is added for that extension.
				int max = this.childNodeList.Count;
				for (int i = 0; i < max; i++)
				{
					XlsxBase v = this.childNodeList[i];
					
					// Default型か調べる
					if (v.customClass != null)
					{
						// A node that carries a customClass is unwrapped to it. The cast then
						// requires every child, after unwrapping, to be a CT_Default.
						v = v.customClass;
					}
					CT_Default ct_dflt = (CT_Default)v;

					// 必要な条件は＠Extension属性

					if (string.Compare(ct_dflt.extension.value, extension) == 0)
					{
						// 存在した。
						// 変更点はContentType属性
						ct_dflt.contentType.value = contentType;
						ct_dflt.SetModify();
						return (ct_dflt);
					}
				}
			}

			// Reached when replaceMode is false or no entry matched. Without replaceMode, an
			// existing extension gets a second Default.
			CT_Default resultData = new CT_Default();

			// 属性生成
			resultData.extension = new XlsxBaseAttr();
			resultData.contentType = new XlsxBaseAttr();

			resultData.SetParent(this, "Default");

			resultData.extension.value = extension;
			resultData.contentType.value = contentType;

			resultData.LearnAttribute("Extension", null, resultData.extension, true);
			resultData.LearnAttribute("ContentType", null, resultData.contentType, true);

			base.AppendDefaultNodeList(null, resultData);
			this.deleteTable.Add(resultData);
			resultData.SetModify();

			return (resultData);
		}
		#endregion

		// 文字列partNameを検索文字列として使用
		#region internal CT_Override SearchOverrideName(string partName, ref int index)	検索
		internal CT_Override SearchOverrideName(string partName, ref int index)
		{
			// '/' を省いたPartName
			int startPos = 1;
			// partName may be given with or without its leading slash. With "xl/workbook.xml",
			// startPos is 1, so the stored "/xl/workbook.xml" is compared from its second
			// character over 15 characters. With "/xl/workbook.xml", startPos is 0 and all 16
			// characters are compared. An empty partName throws IndexOutOfRangeException at this
			// index.
			if (partName[0] == '/')		// ディレクトリはオフセット0
			{
				startPos = 0;
			}

			int max = this.GetMainChildCount();
			for (int i = 0; i < max; i++)
			{
				// The cast requires every entry of the main list to be a CT_Override.
				CT_Override myOver = (CT_Override)base.mainNodeList[i];

				// nullか?
				if (myOver == null)
				{
					continue;
				}

				// PartName属性があるか?
				if (XlsxBaseAttr.IsValid(myOver.partName) == false)
				{
					continue;
				}

				// PartNameが一致しているか?
				if (string.Compare(myOver.partName.value, startPos, partName, 0, myOver.partName.value.Length - startPos) != 0)
				{
					continue;
				}
				// index is written only on a match. When nothing matches, null is returned and the
				// caller's index keeps its value.
				index = i;
				return (myOver);
			}

			return (null);
		}
		#endregion




	}

	#endregion
}

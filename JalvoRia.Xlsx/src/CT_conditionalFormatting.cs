/*
 * Reads conditional formatting blocks: each block keeps its sqref range attribute and collects
 * cfRule children as a list. Each rule keeps its type, dxfId, priority, stopIfTrue and operator
 * attributes and collects formula children as CT_formula nodes. Both classes follow the same
 * pattern: attributes first, an early return on a self-closing element, then a walk of the
 * children up to the end tag, with unknown elements sent to AppendDefaultNodeList.
 */
namespace JalvoRia.Xlsx
{
	internal class CT_conditionalFormatting : XlsxBase
	{
		internal XlsxBaseAttr sqref;

		/// <summary>
		/// CT_conditionalFormatting クラスのコンストラクタです。
		/// </summary>
		public CT_conditionalFormatting() { }

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_conditionalFormatting(System.Xml.XmlReader reader, XlsxBase parent)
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
			// Apart from sqref, the attributes are learned generically; the rules are read as
			// repeated children, so one block may hold any number of cfRule elements.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					switch(reader.Name)
					{
						case "sqref":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sqref, reader);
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
						case "cfRule":
							// Rules go into the child list and are not stored in a field, which
							// keeps their document order.
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_cfRule>(reader);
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

	internal class CT_cfRule : XlsxBase
	{
		internal XlsxBaseAttr type;

		internal XlsxBaseAttr dxfId;

		internal XlsxBaseAttr priority;

		internal XlsxBaseAttr stopIfTrue;

		internal XlsxBaseAttr _operator;

		/// <summary>
		/// CT_cfRule クラスのコンストラクタです。
		/// </summary>
		public CT_cfRule() { }

		/// <summary>
		/// コンストラクタです。
		/// </summary>
		/// <param name="reader">ドキュメントの内部を読み取る XML リーダーです</param>
		/// <param name="parent">親クラスのオブジェクトです</param>
		public CT_cfRule(System.Xml.XmlReader reader, XlsxBase parent)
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
			// The five known attributes go into fields, and the rest are learned generically; the
			// XML name "operator" maps to _operator because operator is a C# keyword.
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, ix = 0 ; ix < i ; ix++)
				{
					reader.MoveToAttribute(ix);
					switch(reader.Name)
					{
						case "type":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref type, reader);
							break;
						case "dxfId":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref dxfId, reader);
							break;
						case "priority":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref priority, reader);
							break;
						case "stopIfTrue":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref stopIfTrue, reader);
							break;
						case "operator":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref _operator, reader);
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
						case "formula":
							// Each formula is a CT_formula list child, which also keeps its own
							// text in nodeValue, so a rule can carry several formulas in order.
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_formula>(reader);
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

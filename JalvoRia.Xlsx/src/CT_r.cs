/*
 * Reads one text run. It accepts both prefixed (a:rPr, a:t) and unprefixed (rPr, t) child names,
 * so the same class serves drawing text and shared-string rich text. The character properties go
 * to rPr and the text goes to t; other children are kept as they are. Dispose clears both
 * references on explicit disposal.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// テキストの run
	///  図形テキスト a:r (CT_RegularTextRun): a:rPr, a:t  (改行 a:br も a:rPr だけの run として扱う)
	///  共有文字列のリッチテキスト r (CT_RElt): rPr, t
	/// </summary>
	internal class CT_r : XlsxBase
	{
		internal CT_rPr rPr;
		internal CT_t t;

		public CT_r() { }
		public CT_r(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed && disposing)
			{
				rPr = null;
				t = null;
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int attrCount = reader.AttributeCount;
				for (int i = 0; i < attrCount; ++i)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}
				reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement) break;
					if (reader.NodeType != XmlNodeType.Element) continue;
					// Either spelling of a name fills the same field, so a run reads the same way
					// with or without the prefix.
					switch (reader.Name)
					{
						case "a:rPr":
						case "rPr":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_rPr>(ref rPr, reader);
							break;
						case "a:t":
						case "t":
							GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_t>(ref t, reader);
							break;
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}
	}
}

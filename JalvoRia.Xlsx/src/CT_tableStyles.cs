/*
 * Holds the table style collection as read. It keeps every attribute and every child element as
 * generic nodes so they are written back unchanged, and it looks up the position of a custom table
 * style by its name.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// テーブルスタイルの集まり（tableStyles）。tableStyle はそのまま保持して書き戻す
	/// </summary>
	internal class CT_tableStyles : XlsxBase
	{
		public CT_tableStyles()
		{
		}

		public CT_tableStyles(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes == true)
			{
				int count = reader.AttributeCount;
				for (int loop = 0; loop < count; loop++)
				{
					reader.MoveToAttribute(loop);
					this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement == true)
			{ return true;}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{ break;}

				if (reader.NodeType == XmlNodeType.Element)
				{ this.AppendDefaultNodeList(reader, null, -1, false);}
			}

			return true;
		}

		// テーブルスタイル名で探す。戻り値は tableStyle の番号（なければ -1）
		// 組み込みスタイル（TableStyleMedium2 など）はここに無いので、名前だけの空スタイルは追加しない
		internal int SearchTableStyleNo(string s)
		{
			if (s == null)
			{ return -1;}

			// Only tableStyle children are counted, so other child kinds in the list do not shift
			// the number. For example, children [tableStyle A, other, tableStyle B] give B the
			// number 1.
			int no = 0;
			foreach (XlsxBase node in childNodeList)
			{
				if (string.Compare(node.nodeName, "tableStyle") != 0)
				{ continue;}

				foreach (XlsxBaseAttr attr in node.attributeList)
				{
					// The match is case-sensitive, and string.Compare compares using the current
					// culture. The first tableStyle whose name attribute matches wins.
					if (string.Compare(attr.name, "name") == 0 && string.Compare(attr.value, s) == 0)
					{ return no;}
				}
				no++;
			}

			return -1;
		}
	}
}

/*
 * Holds one .rels part as a list of CT_Relationship children. The list is filled by parsing and
 * written out through SetDefaultElementData. It is edited by CreateRelationship, Import and
 * RemoveChild, each of which calls SetModify when it changes the list. New Ids come from NewId,
 * which scans the current children, so an Id is unique only among the relationships already in
 * this list.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// Relationships（.rels パーツ）
	/// </summary>
	internal class CT_Relationships : XlsxBase
	{
		// 種類を短い名前で渡されたときの既定の接頭辞
		private const string DefaultTypePrefix = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/";

		public CT_Relationships()
		{
		}

		public CT_Relationships(XmlReader reader, XlsxBase parent = null)
		{
			SetParent(parent);
			GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int n = reader.AttributeCount;
				for (int i = 0; i < n; i++)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement)
			{
				return true;
			}

			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
				{
					break;
				}
				if (reader.NodeType == XmlNodeType.Element)
				{
					switch (reader.Name)
					{
						case "Relationship":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_Relationship>(reader);
							break;
						default:
							AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		// .rels を一時ファイルへ書き出す
		internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{
			return SetDefaultElementData(entry, xml, namespaceURI);
		}

		// リレーションを追加する
		// type : "worksheet" などの短い名前（prefix を前に付ける、prefix が null なら既定の接頭辞）か、完全な URI
		internal CT_Relationship CreateRelationship(string type, string target, string prefix = null)
		{
			// "worksheet" with no prefix gets DefaultTypePrefix, and a full URI containing ://
			// with no prefix stays as it is, because concatenating a null prefix adds nothing. A
			// non-null prefix is always prepended, even to a full URI.
			if (prefix == null && type.IndexOf("://") < 0)
			{
				prefix = DefaultTypePrefix;
			}

			CT_Relationship child = new CT_Relationship();
			child.SetParent(this, "Relationship");
			child.Id = new XlsxBaseAttr();
			// TargetMode is left unset, so created relationships carry only Id, Type and Target.
			child.Type = new XlsxBaseAttr();
			child.Target = new XlsxBaseAttr();
			// The Id is computed before AddChild, so the new child is not counted; with rId1 and
			// rId2 present, it gets rId3.
			child.Id.value = NewId();
			child.Type.value = prefix + type;
			child.Target.value = target;
			child.LearnAttribute("Id", null, child.Id);
			child.LearnAttribute("Type", null, child.Type);
			child.LearnAttribute("Target", null, child.Target);

			AddChild(child);
			SetModify();
			return child;
		}

		// 別の .rels のリレーションを Id を変えずに取り込む（target が null なら元の Target のまま）
		internal CT_Relationship Import(CT_Relationship source, string target)
		{
			CT_Relationship child = new CT_Relationship();
			child.SetParent(this, "Relationship");
			child.Id = new XlsxBaseAttr();
			child.Type = new XlsxBaseAttr();
			child.Target = new XlsxBaseAttr();
			// The source Id is copied rather than taken from NewId.
			child.Id.value = source.Id.value;
			child.Type.value = source.Type.value;
			child.Target.value = target != null ? target : source.Target.value;
			child.LearnAttribute("Id", null, child.Id);
			child.LearnAttribute("Type", null, child.Type);
			child.LearnAttribute("Target", null, child.Target);
			if (XlsxBaseAttr.IsValid(source.TargetMode))
			{
				child.TargetMode = new XlsxBaseAttr();
				child.TargetMode.value = source.TargetMode.value;
				child.LearnAttribute("TargetMode", null, child.TargetMode);
			}

			AddChild(child);
			SetModify();
			return child;
		}

		// Id で探す
		internal CT_Relationship SelectId(string id, ref int index)
		{
			int n = GetMainChildCount();
			for (int i = 0; i < n; i++)
			{
				CT_Relationship child = (CT_Relationship)mainNodeList[i];
				if (child == null || !XlsxBaseAttr.IsValid(child.Id))
				{
					continue;
				}
				// string.Compare without options is culture-sensitive and case-sensitive. The
				// first match wins, and index is left untouched when nothing matches.
				if (string.Compare(child.Id.value, id) == 0)
				{
					index = i;
					return child;
				}
			}
			return null;
		}

		// リレーションを削除する
		internal bool RemoveChild(CT_Relationship child)
		{
			int index = mainNodeList.IndexOf(child);
			// A child that is not in this list returns false without marking the part modified.
			if (index < 0)
			{
				return false;
			}
			SetModify();
			return RemoveChild(index);
		}

		// 使われていない Id（rId の番号の最大 +1）
		private string NewId()
		{
			int max = 0;
			int n = GetMainChildCount();
			for (int i = 0; i < n; i++)
			{
				CT_Relationship child = (CT_Relationship)mainNodeList[i];
				int no;
				// Ids not of the form rId plus an integer are ignored. With rId1, rId5 and rIdX
				// present the result is rId6, gaps are not reused, and an empty list gives rId1.
				if (child != null && XlsxBaseAttr.IsValid(child.Id) && child.Id.value.StartsWith("rId")
					&& int.TryParse(child.Id.value.Substring(3), out no) && max < no)
				{
					max = no;
				}
			}
			return "rId" + (max + 1).ToString();
		}
	}
}

/*
 * Typed nodes for an application-properties element and a fileVersion element. Each overrides
 * GetElementData to put known children or attributes into fields, while still keeping everything
 * in the base lists, so export writes them in source order.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	class CT_app : XlsxBase
	{
		internal CT_COMMON_has_string_only application;
		internal CT_COMMON_has_string_only company;
		internal CT_COMMON_has_string_only appVersion;

		public CT_app() { }
		public CT_app(XmlReader reader, XlsxBase parent = null)
		{
			this.SetParent(parent, null);
			GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			// Every attribute here is kept generically; only child elements get typed fields.
			if(reader.HasAttributes)
			{
				for(int n = reader.AttributeCount, i = 0; i < n; i++)
				{
					reader.MoveToAttribute(i);
					string name = reader.Name;
					LearnAttribute(
						reader.Name, reader.Value,
						null, false, -1
						);
				}
				reader.MoveToElement();
			}

			// 空の要素だったらおしまいっと
			if(reader.IsEmptyElement)
			{
				return true;
			}

			// 終わりのタグがくるまで走る
			while(reader.Read())
			{
				if(reader.NodeType == XmlNodeType.EndElement)
				{
					break;
				}
				else if(reader.NodeType == XmlNodeType.Element)
				{
					switch(reader.Name)
					{
						case "Application":
							// The typed child parses its own element first, then is registered in
							// childNodeList through a wrapper so it keeps its place for export; a
							// second Application replaces the field while the first stays in the
							// list.
							GET_ELEMNTDATA_MACRO_CHILD_NODE(ref this.application, reader);
							break;
						case "Company":
							GET_ELEMNTDATA_MACRO_CHILD_NODE(ref this.company, reader);
							break;
						case "AppVersion":
							GET_ELEMNTDATA_MACRO_CHILD_NODE(ref this.appVersion, reader);
							break;
						default:
							// Any other element is kept as a plain node tree.
							AppendDefaultNodeList(reader, null, -1, false);
							break;
					}
				}
			}

			// おしまい
			return true;
		}
	}
	/*----------------------------------------------------------------------*/

	/*----------------------------------------------------------------------*/
	class CT_fileVersion : XlsxBase
	{
		internal XlsxBaseAttr appName;
		internal XlsxBaseAttr lastEdited;
		internal XlsxBaseAttr lowestEdited;
		internal XlsxBaseAttr rupBuild;
		internal XlsxBaseAttr typelibIID;

		public CT_fileVersion() { }
		public CT_fileVersion(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent, null);
			GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if(reader.HasAttributes)
			{
				for(int n = reader.AttributeCount, i = 0; i < n; i++)
				{
					reader.MoveToAttribute(i);
					string name = reader.Name;
					// Known attributes get typed fields that share their attributeList entry;
					// others are learned generically, so list order follows the source either way.
					switch(name)
					{
						case "appName":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref appName, reader);
							break;
						case "lastEdited":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref lastEdited, reader);
							break;
						case "lowestEdited":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref lowestEdited, reader);
							break;
						case "rupBuild":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rupBuild, reader);
							break;
						case "typelibIID":
							GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref typelibIID, reader);
							break;

						default:
							LearnAttribute(
								reader.Name, reader.Value,
								null, false, -1
								);
							break;
					}
				}
				reader.MoveToElement();
			}

			// Returns after the attributes without reading any content, leaving the reader on the
			// element.
			return true;
		}
	}
	/*----------------------------------------------------------------------*/
}

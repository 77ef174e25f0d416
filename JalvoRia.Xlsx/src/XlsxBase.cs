/*
 * Holds a parsed OOXML element as a mutable tree and writes it back out. Reading starts at
 * GetElementData, which records attributes in their source order. It then goes through
 * AppendDefaultNodeList, so every child element lands in childNodeList, either as a plain node or
 * as a wrapper whose customClass points to a typed subclass; repeated records go to the sorted
 * mainNodeList instead. Writing goes through SetDefaultElementData, which emits name, attributes,
 * children, main records and text in that order, to a temp file or to memory. Edits call
 * SetModify, which marks the node and its ancestors.
 */
using System.Collections.Generic;
using System.Xml;
using System.Text;
using System.IO;
using System;

namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	class XlsxBase : SortArray<XlsxBase>
	{
		/*------------------------------------------------------------*/
		protected const int BASEFLAG_NoExportByCountZero = 1;

		/*------------------------------------------------------------*/
		internal bool modify;
		/// <summary>
		/// Attributes in read order; export writes them in this order, and typed fields filled by
		/// GET_ELEMNTDATA_MACRO_ATTRIBUTES share their entries with this list.
		/// </summary>
		internal List<XlsxBaseAttr> attributeList = new List<XlsxBaseAttr>();
		/// <summary>
		/// Every child element in document order, parsed or created; a wrapper whose customClass is
		/// set stands in for a typed child, and export writes the typed object in its place.
		/// </summary>
		internal List<XlsxBase> childNodeList = new List<XlsxBase>();
		/// <summary>
		/// Repeated child records kept apart from childNodeList; AddChild, SortedAddChild,
		/// BinarySearch and RemoveChild use this list by default, and export writes it after the
		/// children, or for a worksheet at one point among them.
		/// </summary>
		internal List<XlsxBase> mainNodeList = new List<XlsxBase>();
		/// <summary>
		/// Bit flags; with BASEFLAG_NoExportByCountZero set, export omits the element entirely
		/// whenever GetMainChildCount() returns 0.
		/// </summary>
		internal byte baseExtendFlags;
		internal string nodeName;
		internal string nodeValue;
		/// <summary>
		/// Set on wrappers in a childNodeList; SearchDefaultNodeList and export use this object's
		/// name and content in place of the wrapper's.
		/// </summary>
		internal XlsxBase customClass;
		/// <summary>
		/// Back link used by SetModify to mark ancestors and by export to tell whether a v element
		/// sits directly under c.
		/// </summary>
		internal XlsxBase parent;
		/*------------------------------------------------------------*/

		/*------------------------------------------------------------*/
		public XlsxBase() { }

		/*------------------------------------------------------------*/
		public XlsxBase(XmlReader reader, XlsxBase parent)
		{
			// Only the name comes from the reader's current node here; attributes and content are
			// read separately by the caller.
			SetParent(parent, null);
			SetOriginalNodeName(reader);
		}

		/*------------------------------------------------------------*/
		protected override void Dispose(bool disposing)
		{
			// Clears and drops the three lists but does not dispose the nodes in them; RemoveChild
			// and XlsxDeleteTable dispose nodes themselves.
			if(!disposed)
			{
				if(disposing)
				{
					attributeList.Clear();
					attributeList = null;
					mainNodeList.Clear();
					mainNodeList = null;
					childNodeList.Clear();
					childNodeList = null;
				}
			}
			base.Dispose(disposing);
		}

		/*------------------------------------------------------------*/
		internal void SetParent(XlsxBase parent, string name = null)
		{
			this.parent = parent;
			// A null name keeps the current nodeName, so re-parenting alone does not rename the
			// node.
			if(name != null)
			{
				nodeName = name;
			}
		}

		/*------------------------------------------------------------*/
		internal void SetModify()
		{
			modify = true;
			// Climbing stops at the first ancestor already marked, on the rule that a marked
			// node's ancestors are marked too; e.g. with leaf, parent and root all unmarked, one
			// call marks all three, and a later call from a sibling leaf stops at parent.
			if(parent != null && parent.modify == false)
			{
				parent.SetModify();
			}
		}

		/*------------------------------------------------------------*/
		internal virtual bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			// Attributes are stored under the reader's qualified names, so prefixes such as r:
			// survive for export to map back to namespaces.
			for(int n = reader.AttributeCount, i = 0; i < n; i++)
			{
				reader.MoveToAttribute(i);
				LearnAttribute(
					reader.Name, reader.Value,
					null, false, -1
					);
			}
			// Moves the reader off the last attribute back to the element, so IsEmptyElement and
			// Read below act on the element itself.
			reader.MoveToElement();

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
					AppendDefaultNodeList(reader, null, -1, false);
				}
			}

			// おしまい
			return true;
		}

		/*------------------------------------------------------------*/
		internal virtual bool SetElementData(XlsxXml xml, string namespaceURI)
		{
			// Virtual entry point for export; export calls it for each main record, so a subclass
			// that overrides it writes its own form instead of the generic tree.
			return SetDefaultElementData(xml, namespaceURI);
		}

		/*------------------------------------------------------------*/
		internal bool LearnAttribute(
			string name,
			string value,
			XlsxBaseAttr customAttr = null,
			bool reLearn = false,
			int insertPosition = -1
			)
		{
			int i, len;

			// With reLearn, the first attribute of the same name is replaced in place, keeping its
			// position. Without reLearn, or with no match, the attribute is added: appended for a
			// negative insertPosition, otherwise inserted at that index. A null value leaves the
			// stored object's value as given. The result is always true.
			if(reLearn)
			{
				len = attributeList.Count;
				for(i = 0; i < len; i++)
				{
					if(string.Compare(name, attributeList[i].name) == 0)
					{
						// A customAttr may carry no name of its own; it then takes the searched
						// name below.
						attributeList[i] = customAttr != null ? customAttr : new XlsxBaseAttr();
						// XlsxDrawDataが入ってると、これは独自タグのようなものだから
						if(string.IsNullOrEmpty(attributeList[i].name))
						{
							attributeList[i].name = name;
						}
						if(value != null)
						{
							attributeList[i].value = value;
						}
						return true;
					}
				}
			}

			XlsxBaseAttr ba = customAttr != null ? customAttr : new XlsxBaseAttr();

			ba.name = name;
			if(value != null)
			{
				ba.value = value;
			}

			if(insertPosition < 0)
			{
				attributeList.Add(ba);
			}
			else
			{
				attributeList.Insert(insertPosition, ba);
			}

			return true;
		}

		/*------------------------------------------------------------*/
		internal bool RemoveAttribute(string name)
		{
			int i, len;

			len = attributeList.Count;
			// Only the first attribute whose name compares equal, case included, is removed;
			// returns false when none matches.
			for(i = 0; i < len; i++)
			{
				if(string.Compare(name, attributeList[i].name) == 0)
				{
					attributeList.RemoveAt(i);
					return true;
				}
			}

			return false;
		}

		/*------------------------------------------------------------*/
		internal int SearchDefaultNodeList(string name)
		{
			if(name == null)
			{
				return -1;
			}

			int i, len;
			string nodeName;

			// Matches each entry's effective name, taking a wrapper's customClass name over its
			// own, and returns the first index; -1 for a null name or no match.
			len = childNodeList.Count;
			for(i = 0; i < len; i++)
			{
				nodeName = childNodeList[i].customClass != null ?
					childNodeList[i].customClass.nodeName : childNodeList[i].nodeName;

				if(nodeName != null && string.Compare(nodeName, name) == 0)
				{
					return i;
				}
			}

			return -1;
		}

		/*------------------------------------------------------------*/
		internal bool AppendDefaultNodeList(XmlReader reader, XlsxBase cc = null, int insertPosition = -1, bool insertNext = false)
		{
			XlsxBase xb;

			// 子供を登録
			xb = new XlsxBase(reader, this);
			xb.customClass = cc;

			// insertNext places the node after the given index, so position 2 becomes 3; a
			// negative index or one at or past the end appends, so position 2 with insertNext on a
			// three-item list appends.
			if(insertPosition >= 0 && insertNext)
			{
				// 該当noeの次に追加
				insertPosition++;
			}

			if(insertPosition < 0 || insertPosition >= childNodeList.Count)
			{
				childNodeList.Add(xb);
			}
			else
			{
				childNodeList.Insert(insertPosition, xb);
			}

			// 標準の要素群は再帰で格納
			if(cc == null)
			{
				// Only a plain wrapper reads its subtree here; a typed child has already parsed
				// its own element before being registered.
				xb.AppendDefaultChildNodeList(reader);
			}

			if(cc != null)
			{
				// The value goes on the typed object rather than the wrapper, since export writes
				// the typed object.
				xb = cc;
			}

			// reader is null when called from CreateChild and CreateColor; then no value is taken.
			if(reader != null && !string.IsNullOrEmpty(reader.Value))
			{
				// 値があれば
				xb.nodeValue = reader.Value;
			}

			// おしまい
			return true;
		}

		/*------------------------------------------------------------*/
		internal bool SetDefaultElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{
			string tempPath = null;
			if(entry != null)
			{
				tempPath = entry.temporaryPath;
			}

			JalvoRia.ExcelCreator.TemporaryFile temporary = new JalvoRia.ExcelCreator.TemporaryFile(tempPath);
			// Any temp file left on xml by an earlier call is disposed and replaced, so xml holds
			// one temp file at a time.
			if(xml.temporaryFile != null)
			{
				xml.temporaryFile.Dispose();
			}

			xml.temporaryFile = temporary;
			// The file is created and closed first so that the writer below can open it by name.
			temporary.Create(false);

			temporary.Close();

			bool ret = false;
			XmlWriterSettings settings;

			try
			{
				settings = new XmlWriterSettings();
				// UTF-8 without a byte-order mark; WriteStartDocument(true) adds standalone="yes"
				// to the declaration.
				settings.Encoding = new UTF8Encoding(false);
				using(XmlWriter writer = XmlWriter.Create(temporary.GetFileName(), settings))
				{
					xml.writer = writer;
					writer.WriteStartDocument(true);

					// The writer is left in xml.writer for the recursive calls, which all write
					// through it; any exception makes the result false.
					ret = SetDefaultElementData(xml, namespaceURI);
				}
			}
			catch
			{
				// エラー処理
				return false;
			}

			return ret;
		}

		/*------------------------------------------------------------*/
		internal bool SetDefaultElementDataOnMemory(XmlsEntry entry, XlsxXml xml, string namespaceURI)
		{
			bool ret;
			MemoryStream ms = new MemoryStream();
			XmlWriterSettings settings;

			try
			{
				settings = new XmlWriterSettings();
				settings.Encoding = new UTF8Encoding(false);
				// Same steps as the file form, but the output goes into a memory stream.
				using(XmlWriter writer = XmlWriter.Create(ms, settings))
				{
					xml.writer = writer;
					writer.WriteStartDocument(true);

					ret = SetDefaultElementData(xml, namespaceURI);
				}
			}
			catch
			{
				// エラー処理
				return false;
			}

			// The writer has been disposed by now, so all output is flushed into ms. GetBuffer may
			// be longer than the data, so only ms.Length bytes are copied; e.g. 1200 bytes written
			// into a 2048-byte buffer give a 1200-byte fileData.
			if(ms != null)
			{
				byte[] cacheArray = ms.GetBuffer();
				entry.fileData = new byte[ms.Length];
				entry.fileDataSize = (uint)ms.Length;
				Array.Copy(cacheArray, entry.fileData, ms.Length);

				ms.Dispose();
				ms = null;
			}

			return ret;
		}

		/*------------------------------------------------------------*/
		internal bool SetDefaultElementData(XlsxXml xml, string namespaceURI)
		{
			/* --------------------------------------------------------- */
			string nameSpace;
			// A prefixed name (colon past index 0) is split and its prefix mapped to a fixed
			// namespace URI. The Strict URI is chosen for xdr, c, m and dgm when xml.isStrict is
			// set, and an unknown prefix gets a null URI. For example, c:chart with isStrict false
			// writes local name chart in the 2006 chart namespace.
			int pos = nodeName.IndexOf(":");
			if(pos > 0)
			{
				nameSpace = nodeName.Substring(0, pos);
				string name = nodeName.Substring(pos + 1, nodeName.Length - (pos + 1));
				string ns = null;

				switch(nameSpace)
				{
					case "x15ac":
						ns = "http://schemas.microsoft.com/office/spreadsheetml/2010/11/ac";
						break;

					case "xdr":
						ns = xml.isStrict ? "http://purl.oclc.org/ooxml/drawingml/spreadsheetDrawing" :
							"http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing";
						break;

					case "a14":
						ns = "http://schemas.microsoft.com/office/drawing/2010/main";
						break;

					case "a15":
						ns = "http://schemas.microsoft.com/office/drawing/2012/main";
						break;

					case "a16":
						ns = "http://schemas.microsoft.com/office/drawing/2014/main";
						break;

					case "mc":
						ns = "http://schemas.openxmlformats.org/markup-compatibility/2006";
						break;

					case "c":
						ns = xml.isStrict ? "http://purl.oclc.org/ooxml/drawingml/chart" :
							"http://schemas.openxmlformats.org/drawingml/2006/chart";
						break;

					case "m":
						ns = xml.isStrict ? "http://purl.oclc.org/ooxml/officeDocument/math" :
							"http://schemas.openxmlformats.org/officeDocument/2006/math";
						break;

					case "sle": // 場々は違うが  ver.3.5
						ns = "http://schemas.microsoft.com/office/drawing/2010/slicer";
						break;

					case "dgm": // 場々は違うが  ver.3.3
						ns = xml.isStrict ? "http://purl.oclc.org/ooxml/drawingml/diagram" :
							"http://schemas.openxmlformats.org/drawingml/2006/diagram";
						break;
				}

				xml.writer.WriteStartElement(nameSpace, name, ns);
			}
			else
			{
				// Unprefixed names use the namespace the caller passes down.
				xml.writer.WriteStartElement(nodeName, namespaceURI);
			}
			/* --------------------------------------------------------- */

			bool isSignatureLine = false;
			// Only a15:signatureLine writes attributes whose value is empty; the length test is a
			// quick check before the string compare.
			if(nodeName.Length == 17 && string.Compare("a15:signatureLine", nodeName) == 0)
			{
				isSignatureLine = true;
			}

			// 属性はすべて処理しちゃいます
			foreach(XlsxBaseAttr ba in attributeList)
			{
				// Nameless attributes are always skipped; ones with null or empty values are
				// skipped too, unless this is a signature line.
				if(ba.name.Length.Equals(0))
				{
					continue;
				}

				if(isSignatureLine == false && string.IsNullOrEmpty(ba.value))
				{
					continue;
				}

				string name = ba.name;
				pos = ba.name.IndexOf(":");
				// A prefixed attribute is written only for the prefixes listed; any other prefix
				// leaves it out. xmlns and xml pass a null URI, and the c prefix uses the
				// transitional chart URI regardless of isStrict.
				if(pos > 0)
				{
					nameSpace = ba.name.Substring(0, pos);
					switch(nameSpace)
					{
						case "r":
							{
								string ns = xml.isStrict ? "http://purl.oclc.org/ooxml/officeDocument/relationships" :
									"http://schemas.openxmlformats.org/officeDocument/2006/relationships";
								name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
								xml.writer.WriteAttributeString(nameSpace, name, ns, ba.value);
							}
							break;

						case "mc":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, "http://schemas.openxmlformats.org/markup-compatibility/2006", ba.value);
							break;

						case "x14ac":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, "http://schemas.microsoft.com/office/spreadsheetml/2009/9/ac", ba.value);
							break;

						case "x15ac":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, "http://schemas.microsoft.com/office/spreadsheetml/2010/11/ac", ba.value);
							break;

						case "xmlns":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, null, ba.value);
							break;

						case "xml":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, null, ba.value);
							break;

						case "xm":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, "http://schemas.microsoft.com/office/excel/2006/main", ba.value);
							break;

						case "o":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, "urn:schemas-microsoft-com:office:office", ba.value);
							break;

						case "v":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, "urn:schemas-microsoft-com:vml", ba.value);
							break;

						case "c":
							name = ba.name.Substring(pos + 1, ba.name.Length - (pos + 1));
							xml.writer.WriteAttributeString(nameSpace, name, "http://schemas.openxmlformats.org/drawingml/2006/chart", ba.value);
							break;
					}
				}
				else
				{
					xml.writer.WriteAttributeString(ba.name, ba.value);
				}
			}

			/*-----------------------------------------------------------*/
			// Excelの最適化
			if(this.mainNodeList.Count.Equals(0))
			{
				// cノードで子供ノードがない場合は、vだけ書く（タグのネスト長を短く）
				if(string.Compare(this.nodeName, "c") == 0 && this.GetType() == typeof(CT_c))
				{
					// Reached only for an exact CT_c named c with no main records. The formula is
					// written first; then with vMode 1 the cached vValue becomes a lone v element
					// and the element is closed here, skipping childNodeList and nodeValue. Other
					// vModes fall through to normal export.
					CT_c c = (CT_c)this;

					if(c.f != null)
					{
						c.f.SetElementData(xml, namespaceURI);
					}

					if(c.vMode == 1)
					{
						xml.writer.WriteStartElement("v", namespaceURI);
						xml.writer.WriteString(c.vValue.ToString());
						xml.writer.WriteEndElement();

						xml.writer.WriteEndElement();
						return true;
					}
				}

				// siで、値を別管理しているものは、そっちから引っ張り出す
				if(string.Compare(this.nodeName, "si") == 0)
				{
					// With vMode above 0 the text comes from vValue: vMode 2 adds
					// xml:space="preserve", vParam becomes the phoneticPr fontId, and the element
					// closes here without visiting children.
					CT_si si = (CT_si)this;
					if(si.vMode > 0)
					{
						xml.writer.WriteStartElement("t", namespaceURI);
						if(si.vMode == 2)
						{
							xml.writer.WriteAttributeString("xml", "space", null, "preserve");
						}
						xml.writer.WriteString(XlsxShared.GetControlString(si.vValue));
						xml.writer.WriteEndElement();

						xml.writer.WriteStartElement("phoneticPr", namespaceURI);
						xml.writer.WriteAttributeString("fontId", si.vParam.ToString());
						xml.writer.WriteEndElement();

						xml.writer.WriteEndElement();
						return true;
					}
				}
			}
			/*-----------------------------------------------------------*/

			/*-----------------------------------------------------------*/
			int worksheetPPos = -1;

			int len = childNodeList.Count;

			for(int i = 0; i < len; i++)
			{
				XlsxBase x = childNodeList[i];
				// Wrappers are swapped for their typed object before export.
				if(x.customClass != null)
				{
					x = x.customClass;
				}

				// A node flagged BASEFLAG_NoExportByCountZero that has zero main children is
				// omitted along with all its content.
				if((x.baseExtendFlags & BASEFLAG_NoExportByCountZero) == 0
					|| x.GetMainChildCount() != 0
					)
				{
					x.SetDefaultElementData(xml, namespaceURI);

					// A worksheet writes its main records inline, once, right after the first
					// exported child that is phoneticPr or is followed by dataValidations,
					// printOptions or pageMargins. Math.Min clamps the look-ahead, so the last
					// child compares with itself. worksheetPPos records that this has happened.
					// The look-ahead reads the next wrapper's own nodeName.
					if(mainNodeList.Count > 0 && string.Compare(nodeName, "worksheet") == 0)
					{
						if(worksheetPPos == -1)
						{
							if((string.Compare(x.nodeName, "phoneticPr") == 0)
								|| (string.Compare(childNodeList[Math.Min(i + 1, len - 1)].nodeName, "dataValidations") == 0)
								|| (string.Compare(childNodeList[Math.Min(i + 1, len - 1)].nodeName, "printOptions") == 0)
								|| (string.Compare(childNodeList[Math.Min(i + 1, len - 1)].nodeName, "pageMargins") == 0)
								)
							{
								worksheetPPos = i;

								foreach(var cell in mainNodeList)
								{
									cell.SetElementData(xml, namespaceURI);
								}
							}
						}
					}
				}
			}

			len = mainNodeList.Count;
			// Other elements write their main records after all children, each through its virtual
			// SetElementData.
			if(len > 0 && string.Compare(this.nodeName, "worksheet") != 0)
			{
				foreach(XlsxBase b in mainNodeList)
				{
					b.SetElementData(xml, namespaceURI);
				}
			}
			/*-----------------------------------------------------------*/

			/*-----------------------------------------------------------*/
			if(!string.IsNullOrEmpty(nodeValue))
			{
				// Text of t, and of v directly under c, passes through
				// XlsxShared.GetControlString; any other text is written as stored.
				if(string.Compare(nodeName, "t") == 0		// worksheet, sst
					|| (string.Compare(nodeName, "v") == 0 && parent != null && string.Compare(parent.nodeName, "c") == 0)	// worksheet
					)
				{
					xml.writer.WriteString(XlsxShared.GetControlString(nodeValue));
				}
				else
				{
					xml.writer.WriteString(nodeValue);
				}
			}
			else
			{
				if(len == 0 && string.Compare(nodeName, "c") == 0 && this.GetType() == typeof(CT_c))
				{
					CT_c c = (CT_c)this;
					if(c.vMode == 1)
					{
						xml.writer.WriteStartElement("v", namespaceURI);
						xml.writer.WriteString(c.vValue.ToString());
						xml.writer.WriteEndElement();
					}
				}

				if(string.Compare(nodeName, "sst") == 0)
				{
					// Strings in c.sst.mainNodeList from index len (this node's own record count)
					// onward are written as new si elements, so records already present are not
					// repeated; e.g. with 3 records and 5 strings, indexes 3 and 4 are written.
					CT_sst c = (CT_sst)this;
					int max = c.sst.mainNodeList.Count;
					for(int i = len; i < max; i++)
					{
						string work = c.sst.mainNodeList[i].s;
						int size = work.Length;
						xml.writer.WriteStartElement("si", namespaceURI);
						xml.writer.WriteStartElement("t", namespaceURI);
						// xml:space="preserve" is added when the first or last character lies
						// between 1 and 32, so " a" keeps its space; an empty string gets an empty
						// t and no phoneticPr.
						if((size > 0 && work[0] > '\0' && work[0] <= ' ') ||
							(size > 0 && work[size - 1] > '\0' && work[size - 1] <= ' '))
						{
							xml.writer.WriteAttributeString("xml", "space", null, "preserve");
						}
						xml.writer.WriteString(XlsxShared.GetControlString(work));
						xml.writer.WriteEndElement();
						if(size > 0)
						{
							xml.writer.WriteStartElement("phoneticPr", namespaceURI);
							xml.writer.WriteAttributeString("fontId", "2");
							xml.writer.WriteEndElement();
						}
						xml.writer.WriteEndElement();
					}
				}
			}
			/*-----------------------------------------------------------*/

			// おしまいの解析タグ
			xml.writer.WriteEndElement();

			return true;
		}

		/*------------------------------------------------------------*/
		internal virtual int GetMainChildCount()
		{
			// Virtual, so a subclass may report its own record count; the export skip rule,
			// RemoveChild, IsSameKey and the first/last getters all go through it.
			return mainNodeList.Count;
		}

		/*------------------------------------------------------------*/
		internal void SetOriginalNodeName(string name)
		{
			// A null name is ignored and the current name kept; the reader overload below does the
			// same for a null reader or name.
			if(name != null)
			{
				this.nodeName = name;
			}
		}

		/*------------------------------------------------------------*/
		internal void SetOriginalNodeName(XmlReader reader)
		{
			if(reader != null && reader.Name != null)
			{
				this.nodeName = reader.Name;
			}
		}

		/*------------------------------------------------------------*/
		internal XlsxBase CreateChild(string tagName)
		{
			// The new node is registered through a nameless wrapper whose customClass points at
			// it; no reader is read and SetModify is not called.
			XlsxBase ret = new XlsxBase();
			ret.SetParent(this, tagName);
			AppendDefaultNodeList(null, ret, -1, false);
			return ret;
		}

		/*------------------------------------------------------------*/
		// SortArray
		internal override int AddChild(XlsxBase child, int insertPosition = -1, IList<XlsxBase> items = null)
		{
			// A null items list means mainNodeList; the same default applies to SortedAddChild and
			// BinarySearch.
			return base.AddChild(child, insertPosition, items == null ? this.mainNodeList : items);
		}

		/*------------------------------------------------------------*/
		// SortArray
		internal override int SortedAddChild(XlsxBase child, IList<XlsxBase> items)
		{
			return base.SortedAddChild(child, items == null ? this.mainNodeList : items);
		}
        
		/*------------------------------------------------------------*/
		// Override
		internal override int ChildCompare(XlsxBase item1, XlsxBase item2)
		{
			return base.ChildCompare(item1, item2);
		}

		/*------------------------------------------------------------*/
		// XlsxBase 専用
		internal bool RemoveChild(int index, int count = 1)
		{
			// index + count must not exceed GetMainChildCount(): with 5 records, (3, 2) removes
			// indexes 3 and 4 while (3, 3) fails. Removed records are disposed before the range is
			// taken out, and a count of 0 succeeds and changes nothing.
			if(index < 0 || (index + count) > this.GetMainChildCount())
			{
				return false;
			}

			if(count > 0)
			{
				for(int i = 0; i < count; i++)
				{
					XlsxBase ws = this.mainNodeList[index + i];
					ws.Dispose();
				}

				this.mainNodeList.RemoveRange(index, count);
			}

			return true;
		}

		/*------------------------------------------------------------*/
		// SortArray
		internal bool IsSameKey(XlsxBase child, int index)
		{
			// True only when index is in range and ChildCompare finds the two equal.
			if(index < 0 || index >= this.GetMainChildCount())
			{
				return false;
			}

			if(this.ChildCompare(child, this.mainNodeList[index]) != 0)
			{
				return false;
			}

			return true;
		}
                
		/*------------------------------------------------------------*/
		// SortArray
		internal int BinarySearch(XlsxBase child, SearchMode searchMode, IList<XlsxBase> items)
		{
			return base.BinarySearch(child, searchMode, items == null ? this.mainNodeList : items);
		}

		/*------------------------------------------------------------*/
		internal void Copy(XlsxBase s)
		{
			// Appends to this node's existing lists. parent and customClass are shared with s, not
			// duplicated. Attributes are copied by name and value, and childNodeList is copied
			// recursively into plain XlsxBase nodes; mainNodeList and baseExtendFlags are not
			// copied.
			modify = s.modify;
			nodeName = s.nodeName;
			nodeValue = s.nodeValue;
			parent = s.parent;
			customClass = s.customClass;

			int i, n;
			n = s.attributeList.Count;
			for(i = 0; i < n; i++)
			{
				XlsxBaseAttr a = new XlsxBaseAttr();
				a.name = s.attributeList[i].name;
				a.value = s.attributeList[i].value;
				attributeList.Add(a);
			}

			n = s.childNodeList.Count;
			for(i = 0; i < n; i++)
			{
				XlsxBase a = new XlsxBase();
				a.Copy(s.childNodeList[i]);
				childNodeList.Add(a);
			}
		}

		/*-------------------------------------------------------------*/
		// XlsxBase 専用
		internal CT_color CreateColor(ColorDefine col, string name)
		{
			// A null colour gives null and adds nothing. Otherwise the CT_color is named name or
			// "color", set from col, passed through KeyToTag and added to childNodeList through a
			// wrapper, and the tree is marked modified.
			if(col == null)
			{
				return null;
			}
			CT_color ret = new CT_color();
			ret.SetParent(this, name != null ? name : "color");
			ret.colorDefine = col;
			ret.KeyToTag();
			AppendDefaultNodeList(null, ret, -1, false);
			SetModify();
			return ret;
		}

		/*-------------------------------------------------------------*/
		// XlsxBase 専用
		internal XlsxBase GetFirstChild()
		{
			// Reads mainNodeList, not childNodeList; null when it is empty, and GetLastChild below
			// follows the same rule.
			if(GetMainChildCount() == 0)
			{
				return null;
			}

			return mainNodeList[0];
		}

		/*-------------------------------------------------------------*/
		// XlsxBase 専用
		internal XlsxBase GetLastChild()
		{
			if(GetMainChildCount() == 0)
			{
				return null;
			}

			return mainNodeList[GetMainChildCount() - 1];
		}

		/*-------------------------------------------------------------*/
		// XlsxBase 専用
		internal XlsxBase KeepOnlyOneChild(string name)
		{
			// Finds the first main record named name and removes the run of same-named records
			// directly after it, stopping at the first other name; later matches stay. E.g. [a, b,
			// b, b, c, b] with b keeps index 1, removes 2 and 3, and keeps the last b. Returns the
			// kept record, or null when none matches.
			int cnt = GetMainChildCount();
			if(cnt < 1)
			{
				return null;
			}

			int removeTop = -1;
			int removeCount = 0;
			XlsxBase ret = null;

			for(int i = 0; i < cnt; i++)
			{
				XlsxBase x = mainNodeList[i];
				if(x != null && x.nodeName != null && string.Compare(x.nodeName, name) == 0)
				{
					if(ret == null)
					{
						ret = x;
					}
					else
					{
						if(removeTop == -1)
						{
							removeTop = i;
						}

						removeCount++;
					}
				}
				else
				{
					if(ret != null)
					{
						break;
					}
					continue;
				}
			}

			if(ret == null)
			{
				return null;
			}
			// Marked modified whenever a match exists, even if nothing is removed.
			SetModify();

			if(removeCount != 0)
			{
				RemoveChild(removeTop, removeCount);
			}

			return ret;
		}

		/*-------------------------------------------------------------*/
		// XlsxBase 専用
		protected bool AppendDefaultChildNodeList(XmlReader reader)
		{
			// Same reading loop as GetElementData, but text and whitespace directly inside the
			// element are kept in nodeValue.
			if(reader.HasAttributes)
			{
				for(int n = reader.AttributeCount, i = 0; i < n; i++)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(
						reader.Name,  reader.Value,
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
				else if(reader.NodeType == XmlNodeType.Text ||
					reader.NodeType == XmlNodeType.Whitespace ||
					reader.NodeType == XmlNodeType.SignificantWhitespace)
				{
					// Overwrites rather than appends, so with several text runs only the last
					// remains.
					this.nodeValue = reader.Value;
				}
				else if(reader.NodeType == XmlNodeType.Element)
				{
					// とりあえず子供要素だから、無限ループはない筈
					AppendDefaultNodeList(reader, null, -1, false);
				}
			}

			// おしまい
			return true;
		}

		/*------------------------------------------------------------*/
		protected void GET_ELEMNTDATA_MACRO_CHILD_NODE<T>(
			ref T TAGNAME, XmlReader reader)
			where T : XlsxBase, new()
		{
			TAGNAME = new T();
			TAGNAME.SetParent(this, null);
			TAGNAME.GetElementData(reader);
			AppendDefaultNodeList(reader, TAGNAME, -1, false);
		}

		/*------------------------------------------------------------*/
		protected void GET_ELEMNTDATA_MACRO_CHILD_NODE_WITH_VALUE<T>(
			ref T TAGNAME, XmlReader reader)
			where T : XlsxBase, new()
		{
			TAGNAME = new T();
			TAGNAME.SetParent(this, null);
			TAGNAME.GetElementData(reader);
			AppendDefaultNodeList(reader, TAGNAME, -1, false);
		}

		/*------------------------------------------------------------*/
		protected void GET_ELEMNTDATA_MACRO_CHILD_ARRAY<T>(XmlReader reader)
			where T : XlsxBase, new()
		{
			T TAGNAME = new T();
			TAGNAME.SetParent(this, null);
			TAGNAME.GetElementData(reader);
			mainNodeList.Add(TAGNAME);
		}

		/*------------------------------------------------------------*/
		protected void GET_ELEMNTDATA_MACRO_CHILD_ARRAY_WITH_VALUE<T>(XmlReader reader)
			where T : XlsxBase, new()
		{
			T TAGNAME = new T();
			TAGNAME.SetParent(this, null);
			TAGNAME.GetElementData(reader);
			TAGNAME.nodeValue = reader.Value;
			mainNodeList.Add(TAGNAME);
		}

		/*------------------------------------------------------------*/
		protected void GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref XlsxBaseAttr ATTRNAME, XmlReader reader)
		{
			// The same object is stored in the field and in attributeList, so later edits through
			// the field show up at export.
			ATTRNAME = new XlsxBaseAttr();
			ATTRNAME.value = reader.Value;
			LearnAttribute(reader.Name, reader.Value, ATTRNAME, false, -1);
		}

		/*------------------------------------------------------------*/
		protected void DELETE_DEFAULT_NODE_TAG<T>(T TAGNAME, string TAGSTRS) where T : XlsxBase, new()
		{
			if(TAGNAME != null)
			{
				// The entry is chosen by effective name alone: the first childNodeList entry named
				// TAGSTRS is removed and TAGNAME disposed; nothing happens when no entry matches.
				int pos = SearchDefaultNodeList(TAGSTRS);
				if(pos >= 0)
				{
					childNodeList.RemoveAt(pos);
					TAGNAME.Dispose();
					TAGNAME = null;
				}
			}
		}
	}
	/*----------------------------------------------------------------------*/

	/*----------------------------------------------------------------------*/
	class XlsxDeleteTable : XlsxDisposable
	{
		/// <summary>
		/// Collects nodes to be disposed together; disposing the table disposes each collected node
		/// in order and then drops the list.
		/// </summary>
		internal List<XlsxBase> deleteList = new List<XlsxBase>();

		public XlsxDeleteTable() { }

		protected override void Dispose(bool disposing)
		{
			if(!disposed)
			{
				if(disposing)
				{
					int n = deleteList.Count;
					for(int i = 0; i < n; i++)
					{
						deleteList[i].Dispose();
					}
					deleteList.Clear();
					deleteList = null;
				}
			}
		}

		internal void Add(XlsxBase child)
		{
			deleteList.Add(child);
		}
	}
	/*----------------------------------------------------------------------*/

	/*----------------------------------------------------------------------*/
	class XlsxBaseDrw : XlsxBase
	{
		/// <summary>
		/// Drawing node carrying an XlsxDrawType option beside the usual node data.
		/// </summary>
		internal XlsxDrawType optionParam;

		public XlsxBaseDrw() { }
	}
	/*----------------------------------------------------------------------*/
}

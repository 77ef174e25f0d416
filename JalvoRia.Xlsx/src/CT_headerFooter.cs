/*
 * Parses the worksheet headerFooter element. Its four known attributes go to their own fields, and
 * the six header and footer children go to CT_COMMON_HeaderFooter fields. Anything else is kept
 * through LearnAttribute or AppendDefaultNodeList. SetElementData calls SortTable, which stamps
 * each child that is present with a sortOrder from 1 to 6 and then sorts childNodeList with
 * CT_headerFooter_compare. As a result, children that arrive in any order are rearranged as odd,
 * then even, then first, with the header before the footer in each pair.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_headerFooter : XlsxBase
	{
		internal XlsxBaseAttr alignWithMargins;
		internal XlsxBaseAttr differentFirst;
		internal XlsxBaseAttr differentOddEven;
		internal XlsxBaseAttr scaleWithDoc;
		internal CT_COMMON_HeaderFooter evenFooter;	// evenFooter
		internal CT_COMMON_HeaderFooter evenHeader;	// evenHeader
		internal CT_COMMON_HeaderFooter firstFooter;	// firstFooter
		internal CT_COMMON_HeaderFooter firstHeader;	// firstHeader
		internal CT_COMMON_HeaderFooter oddFooter;	// oddFooter
		internal CT_COMMON_HeaderFooter oddHeader;	// oddHeader

		// Constructors
		public CT_headerFooter()
		{
		}
		public CT_headerFooter(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}


		/// <summary>
		/// Clears the six child references without disposing them; the attribute fields are left as
		/// they are.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (!disposed)
			{
				if (disposing)
				{
					evenFooter = null;
					evenHeader = null;
					firstFooter = null;
					firstHeader = null;
					oddFooter = null;
					oddHeader = null;

				}

			}
			base.Dispose(disposing);
		}

		//<element name="headerFooter" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<sequence>
		//			<element name="oddHeader" type="xsd:string" minOccurs="1" maxOccurs="1"/>
		//			<element name="oddFooter" type="xsd:string" minOccurs="1" maxOccurs="1"/>
		//			<element name="evenHeader" type="xsd:string" minOccurs="1" maxOccurs="1"/>
		//			<element name="evenFooter" type="xsd:string" minOccurs="1" maxOccurs="1"/>
		//			<element name="firstHeader" type="xsd:string" minOccurs="1" maxOccurs="1"/>
		//			<element name="firstFooter" type="xsd:string" minOccurs="1" maxOccurs="1"/>
		//		</sequence>
		//		<attribute name="scaleWithDoc" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="alignWithMargins" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="differentOddEven" type="xsd:boolean" use="optional" default="false"/>
		//		<attribute name="differentFirst" type="xsd:boolean" use="optional" default="false"/>
		//	</complexType>
		//</element>
		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);
			if (reader.HasAttributes)
			{
				for (int i = reader.AttributeCount, j = 0; j < i; j++)
				{
					reader.MoveToAttribute(j);
					// Each known attribute name has its own field. Any other attribute, including
					// namespace declarations, is recorded by LearnAttribute.
					switch (reader.Name)
					{
					case "alignWithMargins":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref alignWithMargins, reader); ;
						break;
					case "differentFirst":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref differentFirst, reader); ;
						break;
					case "differentOddEven":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref differentOddEven, reader); ;
						break;
					case "scaleWithDoc":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref scaleWithDoc, reader); ;
						break;
					default:
						LearnAttribute(reader.Name, reader.Value);
						break;
					}
				}
				reader.MoveToElement();
			}
			if (reader.IsEmptyElement)
				return true;
			while (reader.Read())
			{
				if (reader.NodeType == XmlNodeType.EndElement)
					break;
				// Text between the children is not read, so this method never assigns nodeValue.
				if (reader.NodeType == XmlNodeType.Element)
				{
					// Names are matched without a prefix. The order in which the children appear
					// does not matter here, because SortTable reorders them later.
					switch (reader.Name)
					{
					case "oddHeader":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref oddHeader, reader);
						break;
					case "oddFooter":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref oddFooter, reader);
						break;
					case "evenHeader":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref evenHeader, reader);
						break;
					case "evenFooter":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref evenFooter, reader);
						break;
					case "firstHeader":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref firstHeader, reader);
						break;
					case "firstFooter":
						GET_ELEMNTDATA_MACRO_CHILD_NODE(ref firstFooter, reader);
						break;
					default:
						AppendDefaultNodeList(reader);
						break;
					}
				}
			}
			return true;
		}


		/// <summary>
		/// Only reorders childNodeList. The xml and namespaceURI arguments are not used in this
		/// method, and it always returns true.
		/// </summary>
		internal override bool SetElementData(XlsxXml xml, string namespaceURI)
		{

			SortTable(); // order is: oddHeader oddFooter evenHeader evenFooter firstHeader firstFooter

			return true;
		}

		internal void SortTable()
		{
			var nodeCount = childNodeList.Count;
			// An empty list has nothing to sort, so the method returns before stamping any
			// sortOrder.
			if (nodeCount < 1) { return; }

			// Children that are absent are skipped. The numbers follow the schema sequence, from
			// oddHeader as 1 to firstFooter as 6.
			if (oddHeader != null) { oddHeader.sortOrder = 1; }
			if (oddFooter != null) { oddFooter.sortOrder = 2; }
			if (evenHeader != null) { evenHeader.sortOrder = 3; }
			if (evenFooter != null) { evenFooter.sortOrder = 4; }
			if (firstHeader != null) { firstHeader.sortOrder = 5; }
			if (firstFooter != null) { firstFooter.sortOrder = 6; }
			// Sorts the whole list in ascending sortOrder. The comparer can read an entry only if
			// its customClass is a CT_COMMON_HeaderFooter whose sortOrder has been set.
			childNodeList.Sort(0, nodeCount, new CT_headerFooter_compare<XlsxBase>());
		}
	}
}
namespace JalvoRia.Xlsx
{
	/// <summary>
	/// Orders list entries by the sortOrder of their customClass, after casting it to
	/// CT_COMMON_HeaderFooter.
	/// </summary>
	internal class CT_headerFooter_compare<T> : System.Collections.Generic.IComparer<T> where T : XlsxBase
	{

		#region IComparer<JalvoRia.Xlsx.XlsxBase> Members

		public int Compare(T item1, T item2)
		{
			// Controls Sort order of type CT_COMMON_HeaderFooter
			var element1 = item1.customClass as CT_COMMON_HeaderFooter;
			var element2 = item2.customClass as CT_COMMON_HeaderFooter;

			// The subtraction gives the sign that List.Sort needs. For example, oddFooter at 2
			// against evenHeader at 3 yields -1, so oddFooter sorts first; equal orders yield 0.
			// With values from 1 to 6 the difference cannot overflow.
			return element1.sortOrder - element2.sortOrder; // result will be used as sort index, coding will run ascending sort
		}
		#endregion
	}
}

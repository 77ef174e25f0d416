using System.Xml;
using JalvoRia.Xlsx;


namespace JalvoRia.Xlsx
{
	internal class CT_sheetProtection : XlsxBase
	{
		internal XlsxBaseAttr autoFilter;
		internal XlsxBaseAttr deleteColumns;
		internal XlsxBaseAttr deleteRows;
		internal XlsxBaseAttr formatCells;
		internal XlsxBaseAttr formatColumns;
		internal XlsxBaseAttr formatRows;
		internal XlsxBaseAttr insertColumns;
		internal XlsxBaseAttr insertHyperlinks;
		internal XlsxBaseAttr insertRows;
		internal XlsxBaseAttr objects;
		internal XlsxBaseAttr password;
		internal XlsxBaseAttr pivotTables;
		internal XlsxBaseAttr scenarios;
		internal XlsxBaseAttr selectLockedCells;
		internal XlsxBaseAttr selectUnlockedCells;
		internal XlsxBaseAttr sheet;
		internal XlsxBaseAttr sort;

		// Constructors
		public CT_sheetProtection()
		{
		}
		public CT_sheetProtection(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}

		//<element name="sheetProtection" minOccurs="1" maxOccurs="1">
		//	<complexType>
		//		<attribute name="password" type="ST_UnsignedShortHex" use="optional"/>
		//		<attribute name="sheet" type="xsd:boolean" use="optional" default="false"/>
		//		<attribute name="objects" type="xsd:boolean" use="optional" default="false"/>
		//		<attribute name="scenarios" type="xsd:boolean" use="optional" default="false"/>
		//		<attribute name="formatCells" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="formatColumns" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="formatRows" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="insertColumns" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="insertRows" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="insertHyperlinks" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="deleteColumns" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="deleteRows" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="selectLockedCells" type="xsd:boolean" use="optional" default="false"/>
		//		<attribute name="sort" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="autoFilter" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="pivotTables" type="xsd:boolean" use="optional" default="true"/>
		//		<attribute name="selectUnlockedCells" type="xsd:boolean" use="optional" default="false"/>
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
					switch (reader.Name)
					{
					case "autoFilter":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref autoFilter, reader); ;
						break;
					case "deleteColumns":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref deleteColumns, reader); ;
						break;
					case "deleteRows":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref deleteRows, reader); ;
						break;
					case "formatCells":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref formatCells, reader); ;
						break;
					case "formatColumns":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref formatColumns, reader); ;
						break;
					case "formatRows":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref formatRows, reader); ;
						break;
					case "insertColumns":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref insertColumns, reader); ;
						break;
					case "insertHyperlinks":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref insertHyperlinks, reader); ;
						break;
					case "insertRows":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref insertRows, reader); ;
						break;
					case "objects":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref objects, reader); ;
						break;
					case "password":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref password, reader); ;
						break;
					case "pivotTables":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref pivotTables, reader); ;
						break;
					case "scenarios":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref scenarios, reader); ;
						break;
					case "selectLockedCells":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref selectLockedCells, reader); ;
						break;
					case "selectUnlockedCells":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref selectUnlockedCells, reader); ;
						break;
					case "sheet":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sheet, reader); ;
						break;
					case "sort":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref sort, reader); ;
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
				else
				if (reader.NodeType == XmlNodeType.Element)
				{
					AppendDefaultNodeList(reader);
				}
			}
			return true;
		}

	}
}

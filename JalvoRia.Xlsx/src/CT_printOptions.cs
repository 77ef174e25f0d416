/*
 * Reads the print options element: horizontalCentered, verticalCentered, gridLines, gridLinesSet
 * and headings are each stored in their own field, any other attribute is passed to
 * LearnAttribute, and child elements are kept as default nodes.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	internal class CT_printOptions:XlsxBase
	{
		internal XlsxBaseAttr		gridLines;
		internal XlsxBaseAttr		gridLinesSet;
		internal XlsxBaseAttr		headings;
		internal XlsxBaseAttr		horizontalCentered;
		internal XlsxBaseAttr		verticalCentered;

		public CT_printOptions()
		{
		}
		public CT_printOptions(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent,null);

			GetElementData(reader);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if(reader.HasAttributes)
			{
				for(int n=reader.AttributeCount,i=0 ; i < n ; i++)
				{
					reader.MoveToAttribute(i);
					// Each matched case continues the loop, so only names missing from the switch
					// reach LearnAttribute below.
					switch(reader.Name)
					{
					case "horizontalCentered":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	horizontalCentered,	reader);	continue;
					case "verticalCentered":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	verticalCentered,	reader);	continue;
					case "gridLines":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	gridLines,	reader);	continue;
					case "gridLinesSet":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	gridLinesSet,	reader);	continue;
					case "headings":
						GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	headings,	reader);	continue;
					}
					LearnAttribute(reader.Name,reader.Value,null,false,-1);
				}
				reader.MoveToElement();
			}

			if( reader.IsEmptyElement )	return(true);

			// Text and other non-element nodes inside are dropped, and reading stops at the first
			// end tag.
			while(reader.Read())
			{
				if( reader.NodeType == XmlNodeType.EndElement )	break;
				if( reader.NodeType != XmlNodeType.Element )	continue;

				AppendDefaultNodeList(reader,null,-1,false);
			}
			return(true);
		}
	}
}

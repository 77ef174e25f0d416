/*
 * Reads a value element, storing its attributes through LearnAttribute and its text in nodeValue.
 */
using System.Drawing.Imaging;
using System.Xml;

namespace JalvoRia.Xlsx
{
	// xsd:string
	internal class CT_v:XlsxBase
	{
		public CT_v()
		{
		}
		public CT_v(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent,null);

			GetElementData(reader);
		}

		// read from the external
		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			if(reader.HasAttributes)
			{
				for(int n=reader.AttributeCount,i=0 ; i < n ; i++)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name,reader.Value,null,false,-1);
				}
				reader.MoveToElement();
			}

			if( reader.IsEmptyElement )	return(true);

			while(reader.Read())
			{
				if( reader.NodeType == XmlNodeType.EndElement ) break;
				if( (reader.NodeType == XmlNodeType.Text)||
					(reader.NodeType == XmlNodeType.Whitespace)||
					(reader.NodeType == XmlNodeType.SignificantWhitespace))
				{
					// Text under a parent named c is passed through XlsxShared.SetControlString
					// before being stored; under any other parent, or with no parent, the raw text
					// is kept, and the last text node read wins.
					if( (parent != null)&&(string.Compare(parent.nodeName,"c") == 0) )
					{
						nodeValue = XlsxShared.SetControlString(reader.Value);
					}
					else
					{
						nodeValue = reader.Value;
					}
				}
			}
			return(true);
		}
	}
}

/*
 * Reads an is element of type CT_RstType: attributes go to LearnAttribute, a phoneticPr child is
 * built into its own field, and every other child element is kept through AppendDefaultNodeList.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	// CT_RstType
	internal class CT_is:XlsxBase
	{
		internal	CT_phoneticPr	phoneticPr;
 
		public CT_is()
		{
		}
		public CT_is(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent,null);

			GetElementData(reader);
		}

		/// <summary>
		/// The phoneticPr reference is dropped only when disposing is true and the object is not
		/// yet disposed; the base Dispose runs in every case.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if( !disposed )
			{
				if( disposing )
				{
					phoneticPr	= null;
				}
			}
			base.Dispose(disposing);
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
				if( reader.NodeType == XmlNodeType.EndElement )	break;
				if( reader.NodeType != XmlNodeType.Element )	continue;

				switch(reader.Name)
				{
				case "phoneticPr":	GET_ELEMNTDATA_MACRO_CHILD_NODE(ref phoneticPr,	reader);	continue;
				default				:
									AppendDefaultNodeList(reader,null,-1,false);
									continue;
				}
			}
			return(true);
		}
	}
}

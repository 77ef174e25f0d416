/*
 * Wraps a vt element: the constructor attaches the parent, then parses it.
 */
using System.Xml;

namespace JalvoRia.Xlsx{
	internal class CT_vt : XlsxBase
	{

		public CT_vt()
		{
		}

		public CT_vt(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent, null);
			GetElementData(reader);
		}


	} // class CT_vt : XlsxBase
	
} // namespace

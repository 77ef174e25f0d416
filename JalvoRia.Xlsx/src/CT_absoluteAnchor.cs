/*
 * Holds one drawing element with a clientData child reference. The reader constructor links the
 * parent, then parses with the inherited GetElementData. Dispose drops clientData before the base
 * cleanup runs.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    internal class CT_absoluteAnchor : XlsxBase
    {
        internal CT_clientData clientData;
        public CT_absoluteAnchor() { }
		public CT_absoluteAnchor(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
        protected override void Dispose(bool disposing)
        {
            if(!this.disposed)
            {
                if(disposing)
                {
                	if(clientData != null) clientData = null;
 
                }
            }
            base.Dispose (disposing);
        }
    }
}

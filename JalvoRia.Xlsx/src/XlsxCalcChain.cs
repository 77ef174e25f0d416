/*
 * Holds the parsed calculation-chain part. Constructing with a reader builds CT_calcChain from it,
 * and SetElementData writes it back, returning false when nothing was loaded.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class XlsxCalcChain : XlsxDisposable
    {
        internal CT_calcChain calcChain;
        internal CT_Relationship ownRelationship;
        internal XmlsEntry xmlsEntry;

        public XlsxCalcChain()
        {
        }

        public XlsxCalcChain(XmlReader reader)
        {
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    if (this.calcChain != null)
                    {
                        this.calcChain.Dispose();
                    }
                    this.calcChain = null;
                }
                // Marked disposed even when called without disposing, so a later call does
                // nothing.
                this.disposed = true;
            }
        }

        internal bool GetElementData(XmlReader reader)
        {
            this.calcChain = new CT_calcChain(reader, null);
            return true;
        }

        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            return ((this.calcChain != null) && this.calcChain.SetElementData(entry, xml, namespaceURI));
        }
    }
}

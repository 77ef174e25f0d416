/*
 * Holds the workbook's shared string table as CT_sst. Constructing with a reader parses the whole
 * part, and CT_sst closes that reader when it finishes. SetElementData returns false when no table
 * was loaded; CT_sst itself skips the write and returns true when nothing has changed.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class XlsxSharedStrings : XlsxDisposable
    {
        internal CT_Relationship myOwnRelationship;
        internal CT_sst sst;
        internal XmlsEntry xmlsEntry;

        public XlsxSharedStrings()
        {
        }

        public XlsxSharedStrings(XmlReader reader)
        {
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    if (this.sst != null)
                    {
                        this.sst.Dispose();
                    }
                    this.sst = null;
                }
                this.disposed = true;
            }
        }

        internal bool GetElementData(XmlReader reader)
        {
            this.sst = new CT_sst(reader, null);
            return true;
        }

        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            return ((this.sst != null) && this.sst.SetElementData(entry, xml, namespaceURI));
        }
    }
}

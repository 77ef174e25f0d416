/*
 * Holds the parsed styles part as CT_styleSheet and passes the isStrict flag through when reading.
 * SetElementData returns true when no stylesheet was loaded, unlike XlsxSharedStrings and
 * XlsxCalcChain, which return false in that case.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class XlsxStyles : XlsxDisposable
    {
        internal CT_Relationship myOwnRelationship;
        internal CT_styleSheet styleSheet;
        internal XmlsEntry xmlsEntry;

        public XlsxStyles()
        {
        }

        public XlsxStyles(XmlReader reader, bool isStrict)
        {
            this.GetElementData(reader, isStrict);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    if (this.styleSheet != null)
                    {
                        this.styleSheet.Dispose();
                    }
                    this.styleSheet = null;
                }
                // Marked disposed even when called without disposing, so a later call does
                // nothing.
                this.disposed = true;
            }
        }

        internal bool GetElementData(XmlReader reader, bool isStrict)
        {
            this.styleSheet = new CT_styleSheet(reader, null, isStrict);
            return true;
        }

        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            return ((this.styleSheet == null) || this.styleSheet.SetElementData(entry, xml, namespaceURI));
        }
    }
}

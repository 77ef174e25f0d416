/*
 * Holds the parsed custom-properties part as CT_Properties. It reads that part from a reader and
 * writes it back, and gives indexed access to its property entries.
 */
namespace JalvoRia.Xlsx
{
    using System.Xml;

    internal class XlsxCustom : XlsxDisposable
    {
        internal CT_Properties Properties;
        internal XmlsEntry xmlsEntry;

        public XlsxCustom()
        {
        }

        public XlsxCustom(XmlReader reader)
        {
            this.GetElementData(reader);
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    if (this.Properties != null)
                    {
                        this.Properties.Dispose();
                    }
                    this.Properties = null;
                }
                this.disposed = true;
            }
        }

        /// <summary>
        /// Returns 0 when nothing was loaded.
        /// </summary>
        internal int GetCount()
        {
            if (this.Properties != null)
            {
                return this.Properties.GetMainChildCount();
            }
            return 0;
        }

        /// <summary>
        /// Returns null for an out-of-range index. Unlike GetCount, it reads Properties without a
        /// null check, so GetElementData must have run first. Each entry in range must be a
        /// CT_property for the cast to succeed.
        /// </summary>
        internal CT_property GetProperty(int index)
        {
            if ((index < 0) || (index >= this.Properties.GetMainChildCount()))
            {
                return null;
            }
            return (CT_property) this.Properties.mainNodeList[index];
        }

        internal bool GetElementData(XmlReader reader)
        {
            this.Properties = new CT_Properties(reader, null);
            return true;
        }

        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            return ((this.Properties != null) && this.Properties.SetElementData(entry, xml, namespaceURI));
        }
    }
}

/*
 * Wraps the comment data of an xlsx part. GetElementData builds a CT_comments from an XmlReader,
 * SetElementData writes it back through XlsxXml, and ChangeAddress passes a cell shift request
 * down to it. Dispose drops the held object. After that, writing is skipped and address changes
 * report false.
 */
using System;
using System.Xml;
using JalvoRia.ExcelCreator;
using Math = System.Math;

namespace JalvoRia.Xlsx
{
    /// <summary>コメントクラス。</summary>
    internal class XlsxComments
    {
        /// <summary>コメント保持用。</summary>
        internal CT_comments comments;
        internal XmlsEntry xmlsEntry;

        /// <summary>コンストラクタ。</summary>
        public XlsxComments()
        {
        }

        public XlsxComments(XmlReader reader)
        {
            GetElementData(reader);
        }

        public void Dispose()
        {
            comments = null;
        }

        internal bool GetElementData(XmlReader reader)
        {
            // Each call replaces any comments already held.
            comments = new CT_comments(reader, null);
            return true;
        }
        internal bool SetElementData(XmlsEntry entry, XlsxXml xml, string namespaceURI)
        {
            // Having nothing to write counts as success here, while ChangeAddress reports false in
            // the same state.
            if (comments == null) { return true; }
            return comments.SetElementData( xml, namespaceURI);
        }

        internal bool ChangeAddress(int baseX, int baseY,
            int deleteXCount, int deleteYCount, int moveXCount, int moveYCount)
        {
            if (comments == null) { return false; }
            return comments.ChangeAddress(baseX, baseY,
                deleteXCount, deleteYCount, moveXCount, moveYCount);
        }
    }
}

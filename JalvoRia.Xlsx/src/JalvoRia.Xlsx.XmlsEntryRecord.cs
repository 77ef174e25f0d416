using System;
using System.IO;
using JalvoRia.Compression.Libs.zlib;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// Xl Entry file Record.
    /// </summary>
    internal class XmlsEntryRecord
    {
        /// <summary>
        /// File size.
        /// </summary>
        internal uint fileSize;

        /// <summary>
        /// File information.
        /// </summary>
        internal unz_file_info fileInfo = new unz_file_info();

        /// <summary>
        /// Constructor. (Alignment)
        /// </summary>
        public XmlsEntryRecord()
        {
            return;
        }

        /// <summary>
        /// Constructor. (Conversion from array)
        /// </summary>
        /// <param name="bytes">Array of byte.</param>
        public XmlsEntryRecord(byte[] bytes)
        {
            this.SetBytes(bytes, 0);
        }

        /// <summary>
        /// Make data from specified position of byte sequence.
        /// </summary>
        /// <param name="bytes">Array of byte.</param>
        /// <param name="index">Specified position.</param>
        /// <returns>Always true.</returns>
        internal bool SetBytes(byte[] bytes, int index)
        {
            return true;
        }
    }
}

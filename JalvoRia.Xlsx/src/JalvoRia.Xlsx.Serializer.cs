using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// Serialize Header.
    /// </summary>
    internal class SerializeHeader
    {
        internal const byte RECORD_SIZE = 12;

        /// <summary>
        /// Serialize Type.
        /// </summary>
        internal Int16 type;

        /// <summary>
        /// Serialize ID.
        /// </summary>
        internal Int16 id;

        /// <summary>
        /// Serialize Extend Attribute.
        /// </summary>
        internal Int32 ext;

        /// <summary>
        /// Serialize Length.
        /// </summary>
        internal Int32 len;

        /// <summary>
        /// Make data from byte sequence.
        /// </summary>
        /// <param name="bytes">Array of byte.</param>
        /// <returns>true on success, otherwise false.</returns>
        internal bool SetBytes(byte[] bytes)
        {
            return this.SetBytes(bytes, 0);
        }

        /// <summary>
        /// Make data from specified position of byte sequence.
        /// </summary>
        /// <param name="bytes">Array of byte.</param>
        /// <param name="index">Specified position.</param>
        /// <returns>true on success, otherwise false.</returns>
        internal bool SetBytes(byte[] bytes, int index)
        {
            if (bytes == null)
            {
                return false;
            }

            try
            {
                this.type = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.id = BitConverter.ToInt16(bytes, index);
                index += 2;
                this.ext = BitConverter.ToInt32(bytes, index);
                index += 4;
                this.len = BitConverter.ToInt32(bytes, index);
            }
            catch
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Get the header as a byte sequence.
        /// </summary>
        /// <returns>Byte sequence.</returns>
        internal byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);

            try
            {
                ms.Write(BitConverter.GetBytes(this.type), 0, 2);
                ms.Write(BitConverter.GetBytes(this.id), 0, 2);
                ms.Write(BitConverter.GetBytes(this.ext), 0, 4);
                ms.Write(BitConverter.GetBytes(this.len), 0, 4);
            }
            catch
            {
                return null;
            }

            return ms.GetBuffer();
        }
    }

    /// <summary>
    /// Serialize Record.
    /// </summary>
    internal class SerializeRecord
    {
        /// <summary>
        /// Serialize Header.
        /// </summary>
        internal SerializeHeader hdr = new SerializeHeader();

        /// <summary>
        /// Serialize Data.
        /// </summary>
        internal byte[] data;
    }

    /// <summary>
    /// Serialize Class.
    /// </summary>
    internal class Serializer : IDisposable
    {
        // Member variables.
        // ============================================================
        /// <summary>
        /// Table of SerializeRecord.
        /// </summary>
        internal List<SerializeRecord> serializeTable = new List<SerializeRecord>();

        /// <summary>
        /// Size of data.
        /// </summary>
        internal int dataSize;

        /// <summary>
        /// Temporary directory path without a ending slash "/".
        /// </summary>
        internal string temporaryPath;

        /// <summary>
        /// Whether the object has been disposed.
        /// </summary>
        protected bool disposed;

        // Constructor.
        // ============================================================
        /// <summary>
        /// Constructor.
        /// </summary>
        public Serializer()
        {
            return;
        }

        // IDisposable
        // =========================================

        /// <summary>
        /// Releases the managed and unmanaged resources that are used by the Serializer.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);

            // Prevent finalization code for this object from executing a second time.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases the managed and unmanaged resources that are used by the Serializer.
        /// </summary>
        /// <param name="disposing">Flag to determine whether or not to release managed resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing && this.serializeTable != null)
                {
                    this.serializeTable.Clear();
                    this.serializeTable = null;
                }

                this.disposed = true;
            }
        }

        // Members functions.
        // ============================================================
        /// <summary>
        /// Temporary directory path setter.
        /// </summary>
        internal string TemporaryPath
        {
            set
            {
                this.temporaryPath = value;
            }
        }

        /// <summary>
        /// Treat initialization.
        /// </summary>
        internal void Init()
        {
            this.dataSize = 0;
        }

        /// <summary>
        /// Treat release.
        /// </summary>
        internal void Release()
        {
            this.serializeTable.Clear();
            this.Init();
        }

        /// <summary>
        /// Add the serialization record.
        /// </summary>
        /// <param name="rec">serialization record</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int AddRecord(SerializeRecord rec)
        {
            this.dataSize += rec.hdr.len + SerializeHeader.RECORD_SIZE;
            this.serializeTable.Add(rec);
            return 0;
        }

        /// <summary>
        /// Get the data size.
        /// </summary>
        /// <returns>Data size.</returns>
        internal int GetSize()
        {
            return this.dataSize;
        }

        /// <summary>
        /// Serialize the data.
        /// </summary>
        /// <param name="id">ID.</param>
        /// <param name="ext">Extended attribute.</param>
        /// <param name="len">Data length.</param>
        /// <param name="data">Data.</param>
        /// <param name="type">Serialize type.</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int Backup(Int16 id, Int16 ext, int len, byte[] data, Int16 type)
        {
            SerializeRecord rec = new SerializeRecord();
            rec.data = new byte[len];
            rec.hdr.id = id;
            rec.hdr.ext = ext;
            rec.hdr.len = len;
            if (type < 0)
            {
                type = 65;
            }

            rec.hdr.type = type;
            if (len > 0)
            {
                Array.Copy(data, rec.data, len);
            }

            return this.AddRecord(rec);
        }

        /// <summary>
        /// Serialize the string.
        /// </summary>
        /// <param name="id">ID.</param>
        /// <param name="ext">Extended attribute.</param>
        /// <param name="s">String.</param>
        /// <param name="type">Serialize type.</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int Backup(Int16 id, Int16 ext, String s, Int16 type)
        {
            byte[] data = Encoding.Unicode.GetBytes(s);
            return this.Backup(id, ext, data.Length, data, type);
        }

        /// <summary>
        /// Search the serialization record.
        /// </summary>
        /// <param name="id">ID.</param>
        /// <param name="type">Serialize type.</param>
        /// <returns>Serialization record.</returns>
        internal SerializeRecord SearchRecord(Int16 id, Int16 type)
        {
            int sum = this.serializeTable.Count;

            for (int i = 0; i < sum; i++)
            {
                SerializeRecord rec = this.serializeTable[i];

                if ((rec.hdr.id == id) && (rec.hdr.type == type))
                {
                    return rec;
                }
            }

            return null;
        }

        /// <summary>
        /// Revert the data.
        /// </summary>
        /// <param name="rec">Serialization record, or null to search by ID.</param>
        /// <param name="id">ID.</param>
        /// <param name="len">Data length.</param>
        /// <param name="bytes">Destination of the data.</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int Restore(SerializeRecord rec, Int16 id, int len, ref byte[] bytes)
        {
            if (rec == null)
            {
                rec = this.SearchRecord(id, 65);
                if (rec == null)
                {
                    return -1;
                }
            }

            if (len > rec.hdr.len)
            {
                len = rec.hdr.len;
            }

            if (bytes == null)
            {
                bytes = new byte[len];
            }

            Array.Copy(rec.data, bytes, len);
            return 0;
        }

        /// <summary>
        /// Load the data from a file.
        /// </summary>
        /// <param name="fileStream">File stream.</param>
        /// <param name="size">Data size.</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int LoadFile(FileStream fileStream, int size)
        {
            int rv = 0;
            int rd = 0;
            int nread = 0;
            byte[] bytes = new byte[SerializeHeader.RECORD_SIZE];

            if (fileStream == null)
            {
                return -1;
            }

            this.Release();

            while ((rd = fileStream.Read(bytes, 0, SerializeHeader.RECORD_SIZE)) != 0)
            {
                nread += rd;

                SerializeRecord rec = new SerializeRecord();
                rec.hdr.SetBytes(bytes);
                if (rec.hdr.type < 65 || rec.hdr.type > 66)
                {
                    rv = -1;
                    break;
                }

                rec.data = null;
                if (rec.hdr.len > 0)
                {
                    rec.data = new byte[rec.hdr.len];
                    rd = fileStream.Read(rec.data, 0, rec.hdr.len);
                    if (rd == 0)
                    {
                        rv = -2;
                        break;
                    }

                    nread += rd;
                }

                this.Backup(rec.hdr.id, (short)rec.hdr.ext, rec.hdr.len, rec.data, rec.hdr.type);

                if (nread >= size)
                {
                    break;
                }
            }

            return rv;
        }

        /// <summary>
        /// Load the data from a file.
        /// </summary>
        /// <param name="fileName">File name.</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int LoadFile(string fileName)
        {
            int rv = 0;
            byte[] bytes = new byte[SerializeHeader.RECORD_SIZE];

            this.Release();

            using (FileStream fileStream = new FileStream(fileName, FileMode.Open))
            {
                while (fileStream.Read(bytes, 0, SerializeHeader.RECORD_SIZE) != 0)
                {
                    SerializeRecord rec = new SerializeRecord();
                    rec.hdr.SetBytes(bytes);
                    if (rec.hdr.type < 65 || rec.hdr.type > 66)
                    {
                        rv = -1;
                        break;
                    }

                    rec.data = null;
                    if (rec.hdr.len > 0)
                    {
                        rec.data = new byte[rec.hdr.len];
                        if (fileStream.Read(rec.data, 0, rec.hdr.len) == 0)
                        {
                            rv = -2;
                            break;
                        }
                    }

                    this.Backup(rec.hdr.id, (short)rec.hdr.ext, rec.hdr.len, rec.data, rec.hdr.type);
                }

                fileStream.Close();
            }

            return rv;
        }

        /// <summary>
        /// Save the data to a file.
        /// </summary>
        /// <param name="fileStream">File stream.</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int SaveFile(FileStream fileStream)
        {
            int rv = 0;

            if (fileStream == null)
            {
                return -1;
            }

            try
            {
                int sum = this.serializeTable.Count;

                for (int i = 0; i < sum; i++)
                {
                    SerializeRecord rec = this.serializeTable[i];
                    fileStream.Write(rec.hdr.GetBytes(), 0, SerializeHeader.RECORD_SIZE);
                    if (rec.hdr.len != 0)
                    {
                        fileStream.Write(rec.data, 0, rec.hdr.len);
                    }
                }
            }
            catch
            {
                rv = -1;
            }

            return rv;
        }

        /// <summary>
        /// Save the data to a file.
        /// </summary>
        /// <param name="fileName">File name.</param>
        /// <returns>0 is returned at the time of success. In the case of failure, error number returns.</returns>
        internal int SaveFile(string fileName)
        {
            int rv = 0;

            try
            {
                using (FileStream fileStream = new FileStream(fileName, FileMode.Create))
                {
                    int sum = this.serializeTable.Count;

                    for (int i = 0; i < sum; i++)
                    {
                        SerializeRecord rec = this.serializeTable[i];
                        fileStream.Write(rec.hdr.GetBytes(), 0, SerializeHeader.RECORD_SIZE);
                        if (rec.hdr.len != 0)
                        {
                            fileStream.Write(rec.data, 0, rec.hdr.len);
                        }
                    }

                    fileStream.Close();
                }
            }
            catch
            {
                rv = -1;
            }

            return rv;
        }
    }
}

/*
 * Adapts a .NET Stream to the COM IStream contract by forwarding each call to the one wrapped
 * stream. Where the caller passes a pointer for a count or position, the result is written through
 * it with Marshal. The constructor rewinds the stream, so it must be seekable. Clone gives a
 * separate MemoryStream copy with its own position.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace BelreVo.OneNote
{
    /// <summary>
    /// Hands a .NET stream to OneNote as the COM stream (IStream) that its image callback returns.
    /// The stream is read from its start.
    /// </summary>
    internal class CCOMStreamWrapper : IStream
    {
        private readonly Stream _stream;

        /// <summary>
        /// The caller's stream is kept, not copied, so reads or seeks made on it elsewhere move
        /// this wrapper's position too.
        /// </summary>
        public CCOMStreamWrapper(Stream stream)
        {
            _stream = stream;
            // Setting Position throws NotSupportedException on a stream that cannot seek.
            _stream.Position = 0;
        }

        public void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            // May return fewer than cb bytes, and 0 at the end of the stream.
            int read = _stream.Read(pv, 0, cb);
            if (pcbRead != IntPtr.Zero)
            {
                Marshal.WriteInt32(pcbRead, read);
            }
        }

        public void Write(byte[] pv, int cb, IntPtr pcbWritten)
        {
            _stream.Write(pv, 0, cb);
            if (pcbWritten != IntPtr.Zero)
            {
                // Stream.Write either writes all cb bytes or throws, so cb is reported as the
                // count written.
                Marshal.WriteInt32(pcbWritten, cb);
            }
        }

        public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            // STREAM_SEEK_SET, CUR and END are 0, 1 and 2, the same numbers as SeekOrigin Begin,
            // Current and End, so the plain cast maps them.
            long position = _stream.Seek(dlibMove, (SeekOrigin)dwOrigin);
            if (plibNewPosition != IntPtr.Zero)
            {
                Marshal.WriteInt64(plibNewPosition, position);
            }
        }

        public void SetSize(long libNewSize)
        {
            _stream.SetLength(libNewSize);
        }

        public void CopyTo(IStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten)
        {
            // One Read of at most cb bytes from the current position; only the bytes actually read
            // are passed on. For example, 100 requested with 40 left writes 40 and reports 40
            // twice.
            var buffer = new byte[cb];
            int read = _stream.Read(buffer, 0, (int)cb);
            pstm.Write(buffer, read, IntPtr.Zero);
            if (pcbRead != IntPtr.Zero)
            {
                Marshal.WriteInt64(pcbRead, read);
            }
            if (pcbWritten != IntPtr.Zero)
            {
                Marshal.WriteInt64(pcbWritten, read);
            }
        }

        /// <summary>
        /// The stream is not transacted: there is nothing to commit or revert, no region to lock.
        /// </summary>
        public void Commit(int grfCommitFlags)
        {
        }

        public void Revert()
        {
        }

        public void LockRegion(long libOffset, long cb, int dwLockType)
        {
        }

        public void UnlockRegion(long libOffset, long cb, int dwLockType)
        {
        }

        public void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, int grfStatFlag)
        {
            // The size is the stream's whole length, whatever the position; the other fields keep
            // their defaults.
            pstatstg = new System.Runtime.InteropServices.ComTypes.STATSTG { type = 2 /* STGTY_STREAM */, cbSize = _stream.Length };
        }

        public void Clone(out IStream ppstm)
        {
            // The copy starts at position 0, because the constructor rewinds it. The cast throws
            // InvalidCastException when the wrapped stream is not a MemoryStream.
            ppstm = new CCOMStreamWrapper(new MemoryStream(((MemoryStream)_stream).ToArray()));
        }
    }
}

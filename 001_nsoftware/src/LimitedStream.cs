/*
 * Exposes at most a given number of bytes of another stream, optionally after seeking that stream
 * to a start offset; a length of -1 means no limit. A seek failure is recorded and thrown on the
 * first read rather than from the constructor.
 */
using System.IO;
namespace nsoftware
{
namespace core
{
    class LimitedStream : Interop.ByteStream
    {
        private Interop.ByteStream inner;
        private System.IO.IOException pendingError = null;
        private long remaining;

        internal LimitedStream(Interop.ByteStream stream, long offset, long length) : base()
        {
            inner = stream;
            try
            {
                // A Seek that lands anywhere other than offset is treated as an error too.
                if (stream.Seek(offset) != offset)
                {
                    pendingError = new System.IO.IOException();
                }
            }
            catch (IOException error)
            {
                pendingError = error;
            }
            remaining = length;
        }
        
        internal LimitedStream(Interop.ByteStream stream, long length) : base()
        {
            inner = stream;
            remaining = length;
        }
        
        public override int Read(byte[] data, int offset, int count)
        {
            if (offset + count > data.Length)
            {
                // count is clamped to the space left in data.
                count = data.Length - offset;
            }
            int index = 0;
            // Copies byte by byte through ReadByte, so the limit applies per byte; once the limit
            // is reached a call returns 0 rather than -1.
            for (; index < count; index++)
            {
                int value = ReadByte();
                if (value == - 1)
                {
                    break;
                }
                data[offset++] = (byte) value;
            }
            return index;
        }
        
        public override int ReadByte()
        {
            if (pendingError != null)
            {
                throw pendingError;
            }
            int result;
            if (remaining ==  - 1)
            {
                result = inner.ReadByte();
            }
            else if (remaining > 0)
            {
                // Counted down before the read, so a byte is charged even if the inner stream
                // returns -1.
                remaining--;
                result = inner.ReadByte();
            }
            else
            {
                result =  - 1;
            }
            return result;
        }
        
        public override void Close()
        {
            inner.Close();
        }
    }
}
}

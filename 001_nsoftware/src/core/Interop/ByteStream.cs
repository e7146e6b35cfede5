/*
 * A thin wrapper over a System.IO.Stream that defaults to an in-memory stream. Its Read returns -1
 * at end of data instead of 0, and its WriteByte overloads keep only the low 8 bits of their
 * argument. The text and byte-array constructors write their data first, which leaves the position
 * at the end, so Seek(0) must come before reading that data back. ToByteArray gives the whole
 * contents only when the base stream is a MemoryStream.
 */
namespace nsoftware.core.Interop
{
	internal partial class ByteStream
	{
		/// <summary>
		/// Protected internal so subclasses can swap in their own stream after the base constructor
		/// has created a MemoryStream.
		/// </summary>
		protected internal System.IO.Stream BaseStream;

		internal ByteStream(System.IO.Stream stream)
		{
			BaseStream = stream;
		}

		internal ByteStream()
            : this((System.IO.Stream)new System.IO.MemoryStream())
		{
		}
		internal ByteStream(string text) 
            : this((System.IO.Stream) new System.IO.MemoryStream())
		{
			this.WriteString(text);
		}
        internal ByteStream(byte[] data)
            : this((System.IO.Stream) new System.IO.MemoryStream())
		{
			this.Write(data);
		}

        [System.Runtime.CompilerServices.SpecialName]
        public static ByteStream FromFileStream(System.IO.FileStream file)
		{
			return new ByteStream((System.IO.Stream) file);
		}

        public virtual long Seek(long position)
		{
			// Always seeks from the start, so position is absolute; the new position is returned.
			return BaseStream.Seek(position, System.IO.SeekOrigin.Begin);
		}
        public virtual int ReadByte()
		{
			return BaseStream.ReadByte();
		}
        public virtual int Read(byte[] buffer)
		{
			return this.Read(buffer, 0, buffer.Length);
		}
        public virtual int Read(byte[] buffer, int offset, int length)
        {
            int count = BaseStream.Read(buffer, offset, length);
            // Stream.Read gives 0 at end of data, and that becomes -1. A request with length 0
            // also ends up as -1.
            return count == 0 ? -1 : count;
        }
        public virtual void WriteString(string text)
        {
            // Uses Encoding.Default, which depends on the platform, rather than the StringValue
            // and MimeHeaderCodec path the builders use for text.
            Write(System.Text.Encoding.Default.GetBytes(text));
        }
        public virtual void WriteByte(int value)
		{
			// Only the low byte is written, so 0x1FF writes 0xFF.
			BaseStream.WriteByte((byte) value);
		}
        public virtual void WriteByte(long value)
		{
			BaseStream.WriteByte((byte) value);
		}
        public virtual void WriteByte(char value)
		{
			BaseStream.WriteByte((byte) value);
		}
        public virtual void WriteByte(byte value)
		{
			BaseStream.WriteByte(value);
		}

        public virtual void Write(byte[] buffer, int offset, int length)
        {
            BaseStream.Write(buffer, offset, length);
        }
        public virtual void Write(byte[] buffer)
        {
            BaseStream.Write(buffer, 0, buffer.Length);
        }
        public virtual byte[] ToByteArray()
        {
            // MemoryStream.ToArray returns all contents regardless of Position; any other kind of
            // stream gives null.
            return BaseStream is System.IO.MemoryStream ? ((System.IO.MemoryStream)BaseStream).ToArray() : null;
        }
        public virtual void Close()
        {
            // Close is the only member here that tolerates a null BaseStream.
            if (BaseStream != null)
            {
                BaseStream.Close();
            }
        }
        public virtual void Flush()
        {
            BaseStream.Flush();
        }
	}
}

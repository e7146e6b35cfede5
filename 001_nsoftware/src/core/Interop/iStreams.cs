/*
 * ByteStream variants over a byte array or a file. The file versions replace the MemoryStream the
 * base constructor created, and they turn UnauthorizedAccessException into an IOException carrying
 * only its message.
 */
using System;

namespace nsoftware.core.Interop
{
	internal class ByteArrayStream : ByteStream
	{
        /// <summary>
        /// The MemoryStream starts at position 0 over the given array and cannot grow past its
        /// length, so the data is readable at once.
        /// </summary>
        internal ByteArrayStream(byte[] data)
            : base((System.IO.Stream)new System.IO.MemoryStream(data))
		{
		}
	}

	internal class ReadFileStream : ByteStream
	{
        internal ReadFileStream(string path)
		{
			try
			{
                // Opens an existing file read-only.
                this.BaseStream = new System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read);
			}
			catch (System.UnauthorizedAccessException ex)
			{
				throw new System.IO.IOException(ex.Message);
			}
		}
	}

	internal class WriteFileStream : ByteStream
	{
        internal WriteFileStream(FileEntry file)
		{
			try
			{
				// FileMode.Create creates the file or truncates an existing one to zero length.
				this.BaseStream = new System.IO.FileStream(StringValue.ToNativeString(file.GetPathValue()), System.IO.FileMode.Create);
			}
			catch (System.UnauthorizedAccessException ex)
			{
				throw new System.IO.IOException(ex.Message);
			}
		}
        internal WriteFileStream(string path)
		{
			try
			{
				this.BaseStream = new System.IO.FileStream(path, System.IO.FileMode.Create);
			}
			catch (System.UnauthorizedAccessException ex)
			{
                throw new System.IO.IOException(ex.Message);
			}
		}
	}
}

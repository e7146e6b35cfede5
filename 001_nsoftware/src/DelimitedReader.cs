/*
 * Splits a byte stream into segments separated by a delimiter byte sequence, reading the source in
 * chunks into an internal buffer. ReadByte and Read hand out bytes up to the next delimiter,
 * return -2 once when they step over it, and return -1 once the source is exhausted and the buffer
 * drained. After each refill or delimiter change, FindDelimiter must run so that delimiterIndex
 * and scanLimit match the buffer contents. An IOException from the source is kept in PendingError
 * and rethrown by the next read.
 */
using System;
using System.IO;
namespace nsoftware
{
namespace core
{
	
	class DelimitedReader : Interop.ByteStream
    {
    	private Interop.ByteStream source;
    	private const int BufferSize = 20000;
    	private byte[] delimiter;
    	private bool hasMoreData = true;
    	private int capacity = BufferSize;
    	private int totalRead = 0;
    	private int position = 0;
    	/// <summary>
    	/// Starts past any reachable position, so no read treats a byte as the delimiter until
    	/// FindDelimiter has run.
    	/// </summary>
    	private int delimiterIndex = BufferSize + 1;
    	/// <summary>
    	/// Reads refill before reaching this index, so a delimiter split across the end of the
    	/// buffer is never handed out byte by byte; zero at the start forces the first read to fill
    	/// the buffer.
    	/// </summary>
    	private int scanLimit = 0;
    	private int end = 0;
    	private byte[] buffer = new byte[BufferSize];
    	internal IOException PendingError = null;
    
    	internal DelimitedReader(Interop.ByteStream stream, byte[] separator)
    	{
    		source = stream;
    		delimiter = separator;
    	}
    
    	private void FindDelimiter()
    	{
    		scanLimit = end - delimiter.Length + 1;
    		int found = ByteBuffer.IndexOf(buffer, delimiter, position, end);
    		// When no delimiter is found, end + 1 is used; positions never exceed end, so the
    		// position == delimiterIndex checks cannot match.
    		delimiterIndex = found != - 1 ? found : end + 1;
    	}
    
    	internal void SetDelimiter(byte[] separator)
    	{
    		delimiter = separator;
    		// A new delimiter may be longer than the bytes left, so the buffer is refilled before
    		// searching.
    		if (position + separator.Length > end)
    		{
    			FillBuffer();
    		}
    		FindDelimiter();
    	}
    
    	private void FillBuffer()
    	{
    		int kept = end - position;
    		// Unread bytes move to the front, so a partial delimiter at the old end is joined with
    		// the next chunk.
    		System.Array.Copy(buffer, position, buffer, 0, kept);
    		position = 0;
    		try
    		{
    			int read = source.Read(buffer, kept, capacity - kept);
    			// A -1 from the source clears hasMoreData, after which reads no longer look for
    			// delimiters.
    			if ((hasMoreData = !(read ==  - 1)))
    			{
    			}
    			else
    			{
    				read = 0;
    			}
    			end = kept + read;
    			totalRead += read;
    		}
    		catch (IOException error)
    		{
    			// Stored rather than thrown; end keeps its old value and the next Read or ReadByte
    			// throws it.
    			PendingError = error;
    		}
    	}
    
    	private void GrowBuffer(int size)
    	{
    		int kept = end - position;
    		byte[] previous = buffer;
    		// capacity is updated so later FillBuffer calls use the larger buffer.
    		buffer = new byte[capacity = size];
    		System.Array.Copy(previous, position, buffer, 0, kept);
    		position = 0;
    		try
    		{
    			int read = source.Read(buffer, kept, size - kept);
    			if ((hasMoreData = !(read ==  - 1)))
    			{
    			}
    			else
    			{
    				read = 0;
    			}
    			end = kept + read;
    			totalRead += read;
    		}
    		catch (IOException error)
    		{
    			PendingError = error;
    		}
    	}
    
    	
    	public override int ReadByte()
    	{
    		if (PendingError != null)
    		{
    			throw PendingError;
    		}
    		int result;
    		if (!hasMoreData)
    		{
    			// After the source is exhausted, buffered bytes are returned as they are, with no
    			// delimiter check.
    			result = position < end ? buffer[position++] : - 1;
    		}
    		else if (position == delimiterIndex)
    		{
    			// The delimiter bytes are skipped and -2 is returned in place of data; the next
    			// call continues with the following segment.
    			position += delimiter.Length;
    			FindDelimiter();
    			result =  - 2;
    		}
    		else if (position >= scanLimit)
    		{
    			FillBuffer();
    			FindDelimiter();
    			result = ReadByte();
    		}
    		else
    		{
    			result = buffer[position++];
    		}
    		return result;
    	}
    	
    	public override int Read(byte[] data, int offset, int count)
    	{
    		if (PendingError != null)
    		{
    			throw PendingError;
    		}
    		int available;
    		int partial;
    		int result;
    		if (!hasMoreData)
    		{
    			available = count < end - position ? count : end - position;
    			if (available == 0)
    			{
    				result =  - 1;
    			}
    			else
    			{
    				System.Array.Copy(buffer, position, data, offset, available);
    				position += available;
    				result = available;
    			}
    		}
    		else if (position == delimiterIndex)
    		{
    			position += delimiter.Length;
    			FindDelimiter();
    			result =  - 2;
    		}
    		else if (position + count >= delimiterIndex && delimiterIndex < end)
    		{
    			partial = delimiterIndex - position;
    			System.Array.Copy(buffer, position, data, offset, partial);
    			position = delimiterIndex;
    			result = partial;
    		}
    		else if (position + count > end)
    		{
    			// More is requested than is buffered, so the buffer is enlarged to hold the whole
    			// request plus one delimiter before retrying.
    			GrowBuffer(count + delimiter.Length);
    			FindDelimiter();
    			result = Read(data, offset, count);
    		}
    		else if (position + count > scanLimit)
    		{
    			// The request reaches the zone where a delimiter could be cut off, so the buffer
    			// is compacted and refilled first.
    			FillBuffer();
    			FindDelimiter();
    			result = Read(data, offset, count);
    		}
    		else
    		{
    			System.Array.Copy(buffer, position, data, offset, count);
    			position += count;
    			result = count;
    		}
    		return result;
    	}
    
    	internal Interop.StringValue ReadToEnd()
    	{
    		byte[] chunk = new byte[BufferSize];
    		ByteBuffer output = new ByteBuffer();
    		try
    		{
    			int read;
    			// The loop stops on any negative result, so -2 at a delimiter ends it as well as
    			// -1 at the end.
    			while ((read = Read(chunk)) >=  0)
    			{
    				output.Append(chunk, 0, read);
    			}
    			return MimeHeaderCodec.ToAsciiString(output.ToArray());
    		}
    		catch (IOException error)
    		{
    			throw new CoreException(error);
    		}
    	}
    
    	internal long GetPosition()
    	{
    		// Bytes taken from the source minus those still unread: totalRead 30000, end 20000 and
    		// position 5000 give 15000. Skipped delimiters count as consumed.
    		long result = totalRead - (end - position);
    		return result;
    	}
    
    	internal bool FoundDelimiter()
    	{
    		byte[] chunk = new byte[BufferSize];
    		int last;
    		try
    		{
    			int read;
    			// Reads and discards until a negative result; the method returns true when that
    			// result was -2 (a delimiter) and false when it was -1 (end of data).
    			do
    			{
    				read = Read(chunk);
    				last = read;
    			}
    			while (read >= 0);
    		}
    		catch (IOException)
    		{
    			throw new CoreException(5);
    		}
    		return last ==  - 2;
    	}
    	
    	public override void Close()
    	{
    		source.Close();
    	}
    }
}
}

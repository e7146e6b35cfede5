/*
 * Passes reads through to another stream and turns the running byte count into a percentage
 * between startPercent and endPercent, which it reports to the message's OnProgress under the
 * shared lock.
 */
namespace nsoftware
{
namespace core
{
    class ProgressStream : Interop.ByteStream
    {
    	private Interop.ByteStream inner;
    	private long totalLength;
    	private long bytesRead = 0;
    	private long lastReported = 0;
    	private int startPercent;
    	private int endPercent;
    	private long reportStep;
    	private object lockObject;
    	private MimeMessage message;
    
    	internal ProgressStream(Interop.ByteStream stream, long length, int start, int end, MimeMessage owner, object syncRoot)
    	{
    		inner = stream;
    		totalLength = length;
    		this.startPercent = start;
    		this.endPercent = end;
    		this.message = owner;
    		this.lockObject = syncRoot;
    		// Gives roughly one report per percentage point: length 1,000,000 over 10..60 gives a
    		// step of 20,000. An empty or inverted range uses 1,000,000 instead.
    		this.reportStep = end > start ? totalLength / (end - start) : 1000000;
    	}
    	
    	private void AddProgress(int count)
    	{
    		bytesRead += count;
    		// With totalLength 0 nothing is reported. After 500,000 of 1,000,000 bytes over
    		// 10..60, the value is 10 + 500000 * 50 / 1000000 = 35.
    		if (totalLength > 0 && bytesRead - lastReported > reportStep)
    		{
    			 Interop.ThreadLockHelper.AcquireLock(lockObject); try { {
    				message.OnProgress(startPercent + (int)(bytesRead * (endPercent - startPercent) / totalLength));
    				lastReported = bytesRead;
    			} } finally { Interop.ThreadLockHelper.ReleaseLock(lockObject);}
    		}
    	}
    	
    	public override int ReadByte()
    	{
    		int result;
    		result = inner.ReadByte();
    		AddProgress(1);
    		return result;
    	}
    	
    	public override int Read(byte[] data)
    	{
    		int result;
    		result = inner.Read(data);
    		AddProgress(result);
    		return result;
    	}
    	
    	public override int Read(byte[] data, int offset, int count)
    	{
    		int result;
    		result = inner.Read(data, offset, count);
    		AddProgress(result);
    		return result;
    	}
    	
    	public override long Seek(long count)
    	{
    		long result;
    		result = base.Seek(count);
    		// Skipped bytes count toward progress but are reported only with the next read.
    		bytesRead += count;
    		return result;
    	}
    	
    	public override void Close()
    	{
    		inner.Close();
    	}
    }
}
}

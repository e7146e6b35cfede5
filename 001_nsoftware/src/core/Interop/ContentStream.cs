/*
 * A ByteStream over a fresh MemoryStream; GetContents returns everything written to it so far.
 */
namespace nsoftware.core.Interop
{
	internal class ContentStream : ByteStream
	{
        public byte[] GetContents()
        {
            return ToByteArray();
        }
        public ContentStream()
		{
		}
    }
}

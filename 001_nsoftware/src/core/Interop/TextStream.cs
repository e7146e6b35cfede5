/*
 * A ByteStream over a new MemoryStream whose ReadString decodes every byte written so far with
 * Encoding.Default, whatever the current position.
 */
namespace nsoftware.core.Interop
{
	internal class TextStream : ByteStream
	{
		internal TextStream()
		{
		}
        public string ReadString()
        {
            byte[] data = ToByteArray();
            return System.Text.Encoding.Default.GetString(data, 0, data.Length);
        }
	}
}

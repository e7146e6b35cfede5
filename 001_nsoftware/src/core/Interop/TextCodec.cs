/*
 * Converts between native strings and bytes through StringValue and MimeHeaderCodec's default
 * conversions, the same path ByteBuilder uses for text.
 */
namespace nsoftware.core.Interop
{
	internal class TextCodec
	{
        public static byte[] EncodeText(string text)
        {
            return MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(text));
        }
        public static string DecodeText(byte[] data)
        {
            return StringValue.ToNativeString(MimeHeaderCodec.ToDefaultString(data));
        }
	}
}

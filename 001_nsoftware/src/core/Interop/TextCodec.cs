namespace nsoftware.core.Interop
{
	/// <summary>
	/// Converts between strings and bytes using MimeHeaderCodec's default encoding.
	/// </summary>
	internal class TextCodec
	{
        public static byte[] EncodeText(string text)
        {
            byte[] bytes = MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(text));
            return bytes;
        }
        public static string DecodeText(byte[] data)
        {
            string text = StringValue.ToNativeString(MimeHeaderCodec.ToDefaultString(data));
            return text;
        }
	}
}

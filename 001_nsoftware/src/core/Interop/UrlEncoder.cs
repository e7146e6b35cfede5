namespace nsoftware.core.Interop {
internal class UrlEncoder {
	static internal string UrlEncode(string Value)	{
		string res="";
		for (int x=0;x<Value.Length;x++) {
			char ch=Value[x];

			// Only ASCII letters pass through unchanged. Digits and punctuation become %XX, so "a1
			// b" gives "a%31%20b".
			if ( ch>=0x61 && ch<=0x7a ||
					 ch>=0x41 && ch<=0x5a) {
				res=res+ch;
			} else {
				res=res+"%";
				// Characters up to 0xFF become one escape; wider ones are escaped as their UTF-8 bytes.
				if (ch>0xFF) {
					int n=char.IsSurrogatePair(Value,x)?2:1;
					res=res+System.BitConverter.ToString(System.Text.Encoding.UTF8.GetBytes(Value.Substring(x,n))).Replace("-","%");
					x+=n-1;
				} else {
					res=res+((byte)ch).ToString("X2");
				}
			}
		}
		return res;
	}

	static internal string UrlEncode(byte[] Value)	{
		string res="";
		for (int x=0;x<Value.Length;x++) {
			byte ch=Value[x];

			if ( ch>=0x61 && ch<=0x7a ||
					 ch>=0x41 && ch<=0x5a) {
				res=res+(char)ch;
			} else {
				res=res+"%";
				res=res+ch.ToString("X2");
			}
		}
		return res;
	}
} // end of file
}

namespace nsoftware.core.Interop {
using System;
using System.Net;

internal class AddressResolver{
	static internal IPAddress ResolveHost(StringValue hostname) {
		// An empty name resolves the local machine's host name.
		StringValue h = ((hostname.Length()>0) ? hostname : StringValue.FromText(Dns.GetHostName()));

		return new_ip_resolve(h);
	}

	static internal IPAddress ParseAddress(StringValue hostname) {
		if (hostname.Length()==0) throw new ConversionException();

		return new_ip_resolve(hostname);
	}

	static IPAddress new_ip_resolve(StringValue Hostname)
	{
		IPAddress I;

		// Literal addresses are parsed first. Only other names go to DNS, and the first address
		// returned is used.
		try{I=IPAddress.Parse(StringValue.ToNativeString(Hostname));}
		catch(Exception ex)  {
			IPHostEntry IPE = Dns.Resolve(StringValue.ToNativeString(Hostname));
			if (IPE.AddressList.Length>0) {
				I=IPE.AddressList[0];
			} else {
				throw new ConversionException();
			}
		}
		return I;
	}

	static internal IPAddress GetLocalAddress() {
		return ResolveHost(StringValue.FromText(""));
	}

	static internal Byte[] GetAddressBytes(IPAddress addr) {
		Byte[] bytes=new Byte[4];
  	uint val=(uint)addr.Address;
  	for (int i=0;i<4;i++) {
    	bytes[i]=(byte)val;
    	val>>=8;
  	}
		return bytes;
	}
} // end of file
}

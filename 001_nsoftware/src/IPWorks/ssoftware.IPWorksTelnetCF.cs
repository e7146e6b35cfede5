/*
 * Event-argument classes for telnet events. Each exposes read-only public properties backed by
 * internal fields, so only code inside the assembly fills them in before raising an event.
 */
using System;
using System.ComponentModel;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
	public class TelnetCommandEventArgs : System.EventArgs {

		public int CommandCode { 
			
			get { return _CommandCode; } 
					}
		internal int    _CommandCode;

	}
	
	public class TelnetConnectedEventArgs : System.EventArgs {

		public int StatusCode { 
			
			get { return _StatusCode; } 
					}
		internal int    _StatusCode;

		public string Description { 
			
			get { return _Description; } 
					}
		internal string    _Description;

	}
	
	public class TelnetDataInEventArgs : System.EventArgs {

		public byte[] TextB { 
			
			get { return _TextB; } 
					}
		internal byte[] _TextB;

		public string Text { 
			// Decoded from TextB with TextCodec on every read; no string is cached, so the raw
			// bytes stay the single source.
			get { return nsoftware.core.Interop.TextCodec.DecodeText(TextB); }
		}

	}
	
	public class TelnetDisconnectedEventArgs : System.EventArgs {

		public int StatusCode { 
			
			get { return _StatusCode; } 
					}
		internal int    _StatusCode;

		public string Description { 
			
			get { return _Description; } 
					}
		internal string    _Description;

	}
	
	public class TelnetDoEventArgs : System.EventArgs {

		public int OptionCode { 
			
			get { return _OptionCode; } 
					}
		internal int    _OptionCode;

	}
	
	public class TelnetDontEventArgs : System.EventArgs {

		public int OptionCode { 
			
			get { return _OptionCode; } 
					}
		internal int    _OptionCode;

	}
	

}

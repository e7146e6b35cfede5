/*
 * One received chunk as raw bytes plus an EOL flag; Text decodes the bytes with TextCodec anew on
 * every read.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	public class IpportDataInEventArgs : EventArgs {
		public byte[] TextB {
			get {
				return _TextB;
			}
		}
		internal byte[] _TextB;
		public string Text {
			get {
				return TextCodec.DecodeText(TextB);
			}
		}

		public bool EOL {
			get {
				return _EOL;
			}
		}
		internal bool _EOL;

	}
}

namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	/// <summary>
	/// Text decodes TextB with TextCodec again on every read, and nothing is cached.
	/// </summary>
	public class IpportDataInEventArgs : EventArgs {
		public byte[] TextB {
			get {
				byte[] value = _TextB;
				return value;
			}
		}
		internal byte[] _TextB;
		public string Text {
			get {
				string value = TextCodec.DecodeText(TextB);
				return value;
			}
		}

		public bool EOL {
			get {
				bool value = _EOL;
				return value;
			}
		}
		internal bool _EOL;

	}
}

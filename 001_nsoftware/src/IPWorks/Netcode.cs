/*
 * Wraps a core ContentCodec held in obj that converts data between a decoded and an encoded form
 * in the format chosen by Format, and reports progress as OnProgress events. obj keeps two
 * buffers, behind DecodedData and EncodedData, each with a byte view, a string view and a ranged
 * setter; file names go through FileName. EncodeToString, DecodeToString, EncodeToFile and
 * DecodeToFile forward to the matching obj methods, and assigning Action runs an operation through
 * obj.Run. Most setters and methods rethrow CoreException as IPWorksException.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace nsoftware.IPWorks {
	/// <summary>The Netcode component is used to encode and decode data in formats such as UU (Unix-to-Unix).</summary>
	public sealed partial class Netcode : System.ComponentModel.Component, nsoftware.core.ProgressSink {
		public delegate void OnProgressHandler (object sender, NetcodeProgressEventArgs e);

		/// <summary>
		/// Created with this as its ProgressSink, so obj calls the OnProgress implementation below
		/// while it works.
		/// </summary>
		internal nsoftware.core.ContentCodec obj;

		private OnProgressHandler progressHandler;

		private static readonly object licenseManagerLock = new object();

		public Netcode(string runtimeLicense) {
			obj = new nsoftware.core.ContentCodec(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		public Netcode() : this((string)null) {
		}

		protected override void Dispose(bool disposing) {
			obj.Dispose();
			base.Dispose(disposing);
		}

		public string About {
			get { return ""; }
			set { }
		}

		public event OnProgressHandler OnProgress {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { progressHandler += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { progressHandler -= value; }
		}

		/// <summary>
		/// Wraps the percentage in NetcodeProgressEventArgs and invokes the handlers synchronously;
		/// the percentage is dropped when nobody has subscribed.
		/// </summary>
		void nsoftware.core.ProgressSink.OnProgress(int percentDone) {
			if (progressHandler != null) {
				NetcodeProgressEventArgs args = new NetcodeProgressEventArgs();
				args._PercentDone = percentDone;
				progressHandler(this, args);
			}
		}

		public int CharsetMode {
			get { return obj.GetCharsetMode(); }
			set { obj.SetCharsetMode(value); }
		}

		[DefaultValue(0)]
		public NetcodeActions Action {
			// Reading returns obj.GetState and writing calls obj.Run, so the two sides go to
			// different obj members.
			get { return (NetcodeActions) obj.GetState(); }
			set {
				try {
					obj.Run((int) value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// DecodedDataB and DecodedData share one buffer in obj; the string form goes through
		/// TextCodec and the byte form does not.
		/// </summary>
		public byte[] DecodedDataB {
			get { return obj.GetDecodedData(); }
			set {
				try {
					obj.SetDecodedData(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		public string DecodedData {
			get { return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetDecodedData()); }
			set {
				try {
					obj.SetDecodedData(nsoftware.core.Interop.TextCodec.EncodeText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// Loads length bytes from value, beginning at offset, into the decoded buffer.
		/// </summary>
		public void SetDecodedData(byte[] value, int offset, int length) {
			try {
				obj.SetDecodedDataRange(value, offset, length);
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		/// Byte view of the encoded buffer, shared with EncodedData and the ranged SetEncodedData.
		/// </summary>
		public byte[] EncodedDataB {
			get { return obj.GetEncodedData(); }
			set {
				try {
					obj.SetEncodedData(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		public string EncodedData {
			get { return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetEncodedData()); }
			set {
				try {
					obj.SetEncodedData(nsoftware.core.Interop.TextCodec.EncodeText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		public void SetEncodedData(byte[] value, int offset, int length) {
			try {
				obj.SetEncodedDataRange(value, offset, length);
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		[DefaultValue(0)]
		public int FileCnt {
			// Read-only count taken from obj.GetFileCount.
			get { return obj.GetFileCount(); }
		}

		[DefaultValue("")]
		public string FileName {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFileName()); }
			set {
				try {
					obj.SetFileName(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue(0)]
		public NetcodeFormats Format {
			// Cast from obj's integer without checking that it is a defined NetcodeFormats member.
			get { return (NetcodeFormats) obj.GetEncodingKind(); }
			set {
				try {
					obj.SetEncodingKind((int) value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue(true)]
		public bool IntelliCode {
			get { return obj.GetIntelliCode(); }
			set {
				try {
					obj.SetIntelliCode(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// 0 is only the designer default; the effect of any value is decided inside obj.
		/// </summary>
		[DefaultValue(0)]
		public int MaxFileSize {
			get { return obj.GetMaxFileSize(); }
			set {
				try {
					obj.SetMaxFileSize(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// Passed to obj as StringValue text exactly as given, with no parsing in this class.
		/// </summary>
		[DefaultValue("0755")]
		public string Mode {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFileMode()); }
			set {
				try {
					obj.SetFileMode(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue(false)]
		public bool Overwrite {
			get { return obj.GetOverwrite(); }
			set {
				try {
					obj.SetOverwrite(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// The default of 1 is designer metadata; the step in use is the one obj reports.
		/// </summary>
		[DefaultValue(1)]
		public int ProgressStep {
			get { return obj.GetProgressStep(); }
			set {
				try {
					obj.SetProgressStep(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		public void DecodeToFile() {
			try {
				obj.DecodeFile();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		public void DecodeToString() {
			try {
				obj.DecodeToString();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		public void EncodeToFile() {
			try {
				obj.EncodeFile();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		public void EncodeToString() {
			try {
				obj.EncodeToString();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
}

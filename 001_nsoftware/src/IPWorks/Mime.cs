/*
 * Wraps a core MimeMessage held in obj so that a MIME message can be handled as a whole message
 * with headers plus a numbered set of parts, all exposed as component properties. Raw message data
 * enters through Message, MessageB or SetMessage; the Decode methods call obj.ParseFile or
 * obj.ParseMemory, and the Encode methods call obj.SaveToFile or obj.SaveToMemory. The thirteen
 * indexer objects built in the constructor hold the same obj, so part values read or written
 * through them reflect the component's current state. Most setters and methods catch CoreException
 * from obj and rethrow it as IPWorksException. Progress that obj reports arrives through the
 * ProgressHandler callback and is raised as OnProgress.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace nsoftware.IPWorks {
	/// <summary>The Mime component is used for MIME decoding and encoding.</summary>
	public sealed partial class Mime : System.ComponentModel.Component, nsoftware.core.ProgressHandler {
		/// <summary>
		/// Signature for OnProgress subscribers; the event args carry only the percentage that obj
		/// passes in.
		/// </summary>
		public delegate void OnProgressHandler (object sender, MimeProgressEventArgs e);

		/// <summary>
		/// Core message object that holds the message and part state; the properties, methods and
		/// indexers of this class read or write through it, and it is disposed with the component.
		/// </summary>
		internal nsoftware.core.MimeMessage obj;

		/// <summary>
		/// Backing delegate for OnProgress; it stays null while nobody is subscribed, which the
		/// callback checks before building event args.
		/// </summary>
		private OnProgressHandler progressHandler;

		/// <summary>
		/// Static, so license validation is serialized across all Mime instances in the process,
		/// not just within one component.
		/// </summary>
		private static readonly object licenseManagerLock = new object();

		/// <summary>
		/// A missing license goes down the same validation path as an explicit one, passed as a
		/// null string.
		/// </summary>
		public Mime() : this((string)null) {
		}

		/// <summary>
		/// obj is created first and given this, so obj can call back into the ProgressHandler
		/// implementation below; the indexers are then bound to that obj, and the license text is
		/// checked last.
		/// </summary>
		public Mime(string runtimeLicense) {
			obj = new nsoftware.core.MimeMessage(this, new object());
			// Each indexer captures the obj reference at this point, so if obj were later replaced
			// the indexers would keep working on the old message.
			_PartContentDisposition = new PartContentDispositionIndexer(obj);
			_PartContentDispositionAttr = new PartContentDispositionAttrIndexer(obj);
			_PartContentId = new PartContentIdIndexer(obj);
			_PartContentType = new PartContentTypeIndexer(obj);
			_PartContentTypeAttr = new PartContentTypeAttrIndexer(obj);
			_PartDecodedFile = new PartDecodedFileIndexer(obj);
			_PartDecodedStringB = new PartDecodedStringBIndexer(obj);
			_PartDecodedString = new PartDecodedStringIndexer(obj);
			_PartEncoding = new PartEncodingIndexer(obj);
			_PartFilename = new PartFilenameIndexer(obj);
			_PartHeaders = new PartHeadersIndexer(obj);
			_PartName = new PartNameIndexer(obj);
			_PartSize = new PartSizeIndexer(obj);
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		/// <summary>
		/// Releases obj before the base Component cleanup, whatever the value of disposing.
		/// </summary>
		protected override void Dispose(bool disposing) {
			obj.Dispose();
			base.Dispose(disposing);
		}

		/// <summary>
		/// The getter always returns an empty string and the setter discards its value.
		/// </summary>
		public string About {
			get { return ""; }
			set { }
		}

		/// <summary>
		/// Synchronized accessors lock on the instance, so concurrent subscribe and unsubscribe
		/// calls do not lose handlers while delegates are combined.
		/// </summary>
		public event OnProgressHandler OnProgress {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { progressHandler += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { progressHandler -= value; }
		}

		/// <summary>
		/// Called by obj while it works; it wraps the raw percentage in MimeProgressEventArgs and
		/// invokes the handlers synchronously on the calling thread, so obj's call does not return
		/// until every handler has finished.
		/// </summary>
		void nsoftware.core.ProgressHandler.OnProgress(int percentDone) {
			// With no subscribers nothing is allocated and the percentage is dropped.
			if (progressHandler != null) {
				MimeProgressEventArgs args = new MimeProgressEventArgs();
				args._PercentDone = percentDone;
				progressHandler(this, args);
			}
		}

		/// <summary>
		/// Passed straight to obj with no exception translation, unlike most setters in this class.
		/// </summary>
		public int CharsetMode {
			get { return obj.GetCharsetMode(); }
			set { obj.SetCharsetMode(value); }
		}

		[DefaultValue(0)]
		public MimeActions Action {
			// The getter reports obj.CurrentState as the enum; the cast does not check that the
			// number is a defined MimeActions member.
			get { return (MimeActions) obj.CurrentState(); }
			set {
				try {
					// Assigning Action does more than store a value: it runs the numbered
					// operation in obj, so any failure of that operation surfaces here as
					// IPWorksException.
					obj.Run((int) value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string Boundary {
			// Strings cross to obj as StringValue, through FromText on the way in and
			// ToNativeString on the way out; this getter is not inside a try, so a CoreException
			// it raised would reach the caller untranslated.
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetBoundary()); }
			set {
				try {
					obj.SetBoundary(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string ContentType {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetContentType()); }
			set {
				try {
					obj.SetContentType(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string ContentTypeAttr {
			// Reads and writes obj's content-type parameters, which obj keeps apart from the
			// ContentType value above.
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetContentTypeParams()); }
			set {
				try {
					obj.SetContentTypeParams(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// MessageB, Message and SetMessage all write the same data in obj; this byte form passes
		/// bytes with no text conversion, while the string form goes through TextCodec.
		/// </summary>
		public byte[] MessageB {
			get { return obj.GetData(); }
			set {
				try {
					obj.SetData(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// Text view of the same data as MessageB, decoded from and encoded to bytes with
		/// TextCodec.
		/// </summary>
		public string Message {
			get { return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetData()); }
			set {
				try {
					obj.SetData(nsoftware.core.Interop.TextCodec.EncodeText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// Takes length bytes of value starting at offset, so a caller can load part of a larger
		/// buffer without first building a new array of its own.
		/// </summary>
		public void SetMessage(byte[] value, int offset, int length) {
			try {
				obj.SetDataRange(value, offset, length);
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		[DefaultValue("")]
		public string MessageHeaders {
			// Top-level message headers, kept in obj separately from each part's PartHeaders.
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetHeader()); }
			set {
				try {
					obj.SetHeader(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue(0)]
		public int PartCount {
			// Number of parts that obj holds; the Part indexers take an index into this set.
			get { return obj.GetPartCount(); }
			set {
				try {
					obj.SetPartCount(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// Parses from a file rather than from the data set through Message; like DecodeFromString,
		/// it leaves its results in obj, where PartCount and the Part indexers read them.
		/// </summary>
		public void DecodeFromFile() {
			try {
				obj.ParseFile();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		/// In-memory counterpart of DecodeFromFile, calling obj.ParseMemory instead of
		/// obj.ParseFile.
		/// </summary>
		public void DecodeFromString() {
			try {
				obj.ParseMemory();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		/// Builds output through obj.SaveToFile; EncodeToString calls obj.SaveToMemory instead.
		/// </summary>
		public void EncodeToFile() {
			try {
				obj.SaveToFile();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		public void EncodeToString() {
			try {
				obj.SaveToMemory();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		/// Calls obj.Reset on the one shared obj, so the indexers see the same reset state as the
		/// component.
		/// </summary>
		public void ResetData() {
			try {
				obj.Reset();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		/// Every indexer class below has this shape: an internal constructor binds it to the
		/// component's obj, and each get or set forwards the index to obj and converts
		/// CoreException into IPWorksException.
		/// </summary>
		public class PartContentDispositionIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartContentDispositionIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The 'Content-Disposition' header (including parameters) of the MIME part.</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartDisposition(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartDisposition(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartContentDispositionIndexer _PartContentDisposition;
		/// <summary>The 'Content-Disposition' header (including parameters) of the MIME part.</summary>
		public Mime.PartContentDispositionIndexer PartContentDisposition {
			get { return _PartContentDisposition; }
			set { _PartContentDisposition = value; }
		}

		/// <summary>
		/// Reads and writes obj's disposition parameters for the part, a separate value from the
		/// one behind PartContentDisposition.
		/// </summary>
		public class PartContentDispositionAttrIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartContentDispositionAttrIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The value from the 'Content-Disposition' header of the part, without parameters.</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartDispositionParams(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartDispositionParams(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartContentDispositionAttrIndexer _PartContentDispositionAttr;
		/// <summary>The value from the 'Content-Disposition' header of the part, without parameters.</summary>
		public Mime.PartContentDispositionAttrIndexer PartContentDispositionAttr {
			get { return _PartContentDispositionAttr; }
			set { _PartContentDispositionAttr = value; }
		}

		public class PartContentIdIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartContentIdIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The value of the 'Content-ID' header of the MIME part.</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartContentId(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartContentId(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartContentIdIndexer _PartContentId;
		/// <summary>The value of the 'Content-ID' header of the MIME part.</summary>
		public Mime.PartContentIdIndexer PartContentId {
			get { return _PartContentId; }
			set { _PartContentId = value; }
		}

		public class PartContentTypeIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartContentTypeIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The 'Content-Type' header (including parameters) of the MIME part.</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartContentType(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartContentType(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartContentTypeIndexer _PartContentType;
		/// <summary>The 'Content-Type' header (including parameters) of the MIME part.</summary>
		public Mime.PartContentTypeIndexer PartContentType {
			get { return _PartContentType; }
			set { _PartContentType = value; }
		}

		/// <summary>
		/// Forwards to obj's content-type parameters for the part, separate from the value behind
		/// PartContentType.
		/// </summary>
		public class PartContentTypeAttrIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartContentTypeAttrIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The value from the 'Content-Type' header of the part, without parameters.</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartContentTypeParams(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartContentTypeParams(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartContentTypeAttrIndexer _PartContentTypeAttr;
		/// <summary>The value from the 'Content-Type' header of the part, without parameters.</summary>
		public Mime.PartContentTypeAttrIndexer PartContentTypeAttr {
			get { return _PartContentTypeAttr; }
			set { _PartContentTypeAttr = value; }
		}

		/// <summary>
		/// Maps to obj's part file path, a different value from PartFilename, which maps to the
		/// part file name.
		/// </summary>
		public class PartDecodedFileIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartDecodedFileIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The decoded part file name.</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartFilePath(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartFilePath(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartDecodedFileIndexer _PartDecodedFile;
		/// <summary>The decoded part file name.</summary>
		public Mime.PartDecodedFileIndexer PartDecodedFile {
			get { return _PartDecodedFile; }
			set { _PartDecodedFile = value; }
		}

		/// <summary>
		/// Byte view of each part's content; PartDecodedString reads and writes the same bytes
		/// through TextCodec.
		/// </summary>
		public class PartDecodedStringBIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartDecodedStringBIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The decoded content of the MIME part.</summary>
			public byte[] this[int index] {
				get {
					try {
						return obj.GetPartBytes(index);
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartBytes(index, value);
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartDecodedStringBIndexer _PartDecodedStringB;
		/// <summary>The decoded content of the MIME part.</summary>
		public Mime.PartDecodedStringBIndexer PartDecodedStringB {
			get { return _PartDecodedStringB; }
			set { _PartDecodedStringB = value; }
		}

		public class PartDecodedStringIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartDecodedStringIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The decoded content of the MIME part.</summary>
			public string this[int index] {
				get {
					try {
						// The bytes come from obj.GetPartBytes, the same call that
						// PartDecodedStringB uses, and TextCodec turns them into text.
						return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetPartBytes(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartBytes(index, nsoftware.core.Interop.TextCodec.EncodeText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartDecodedStringIndexer _PartDecodedString;
		/// <summary>The decoded content of the MIME part.</summary>
		public Mime.PartDecodedStringIndexer PartDecodedString {
			get { return _PartDecodedString; }
			set { _PartDecodedString = value; }
		}

		public class PartEncodingIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartEncodingIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The value of the 'Content-Transfer-Encoding' header of the MIME part.</summary>
			public MimePartEncodings this[int index] {
				get {
					try {
						// Cast from obj's integer without a range check, so a value outside the
						// listed members still comes back as a MimePartEncodings number.
						return (MimePartEncodings) obj.GetPartEncodingIndex(index);
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartEncodingIndex(index, (int) value);
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartEncodingIndexer _PartEncoding;
		/// <summary>The value of the 'Content-Transfer-Encoding' header of the MIME part.</summary>
		public Mime.PartEncodingIndexer PartEncoding {
			get { return _PartEncoding; }
			set { _PartEncoding = value; }
		}

		public class PartFilenameIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartFilenameIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The name of the part file (if any).</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartFileName(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartFileName(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartFilenameIndexer _PartFilename;
		/// <summary>The name of the part file (if any).</summary>
		public Mime.PartFilenameIndexer PartFilename {
			get { return _PartFilename; }
			set { _PartFilename = value; }
		}

		/// <summary>
		/// Raw header text of one part, distinct from the top-level MessageHeaders.
		/// </summary>
		public class PartHeadersIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartHeadersIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The headers of the MIME part.</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartHeader(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartHeader(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartHeadersIndexer _PartHeaders;
		/// <summary>The headers of the MIME part.</summary>
		public Mime.PartHeadersIndexer PartHeaders {
			get { return _PartHeaders; }
			set { _PartHeaders = value; }
		}

		public class PartNameIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartNameIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The name of the part (from the 'name' parameter of the 'Content-Type' header).</summary>
			public string this[int index] {
				get {
					try {
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPartName(index));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
				set {
					try {
						obj.SetPartName(index, nsoftware.core.Interop.StringValue.FromText(value));
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartNameIndexer _PartName;
		/// <summary>The name of the part (from the 'name' parameter of the 'Content-Type' header).</summary>
		public Mime.PartNameIndexer PartName {
			get { return _PartName; }
			set { _PartName = value; }
		}

		/// <summary>
		/// Only a getter is defined, so sizes can be read for each index but never assigned.
		/// </summary>
		public class PartSizeIndexer {
			private nsoftware.core.MimeMessage obj;
			internal PartSizeIndexer(nsoftware.core.MimeMessage obj) { this.obj = obj; }
			/// <summary>The size (in bytes) of the MIME part.</summary>
			public int this[int index] {
				get {
					try {
						return obj.GetPartLength(index);
					} catch (nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
				}
			}
		}

		private PartSizeIndexer _PartSize;
		/// <summary>The size (in bytes) of the MIME part.</summary>
		public Mime.PartSizeIndexer PartSize {
			get { return _PartSize; }
			set { _PartSize = value; }
		}
	}
}

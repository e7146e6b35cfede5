/*
 * A blocking HTTP/1.x client built on ConnectionBase. URL and header properties are stored through
 * setters, which split or rebuild the URL. BeginMethod then runs one request. OpenConnection picks
 * the proxy or the origin host, BuildRequest writes the header block, and the receive loop feeds
 * each arriving line or chunk to NotifyData. NotifyData steps through three states: status line,
 * headers, then body. A non-2xx status makes CheckStatus raise error 151. RunMethod catches that
 * error and follows a Location header up to MaxRedirects times. While no error is pending,
 * progress, headers, cookies and data are reported to the owner when it implements IHttpListener.
 */
using System;
using System.Windows.Forms;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.core {
	internal class HttpRequestControl : ConnectionBase {
		// Constants
		internal const int DefaultPort = 80;
		internal const int DefaultSecurePort = 443;
		/// <summary>
		/// Parse states for the incoming response. The first line moves the state to headers, and
		/// an empty header line moves it to body. RunMethod resets the state to the status line
		/// before each request.
		/// </summary>
		private const int StateStatusLine = 0;
		private const int StateHeaders = 1;
		private const int StateBody = 2;
		/// <summary>
		/// Where body bytes go. TargetFile is used when filePath is set, and TargetBuffer
		/// otherwise. A failed file open or write falls back to TargetNone, which discards the
		/// bytes but still counts them.
		/// </summary>
		private const int TargetNone = 0;
		private const int TargetBuffer = 1;
		private const int TargetFile = 2;
		/// <summary>
		/// Codes passed to BeginMethod. MethodNone cancels the running operation, and MethodReset
		/// clears the request properties instead of sending anything.
		/// </summary>
		internal const int MethodNone = 0;
		internal const int MethodGet = 1;
		internal const int MethodPost = 2;
		internal const int MethodHead = 3;
		internal const int MethodReset = 4;
		internal const int MethodPut = 5;
		internal const int ProxyNone2 = 0;
		internal const int ProxyManual = 1;
		internal const int ProxyAuto = 2;



		private int parseState;
		private int bodyTarget;
		/// <summary>
		/// Body bytes received since the blank line that ended the headers. The buffer limit is
		/// checked against this total, and it is reported as the running count in NotifyDataChunk.
		/// </summary>
		private int bytesReceived;
		private StringValue rawUrl = null;
		private StringValue scheme = null;
		private StringValue host = null;
		private StringValue path = null;
		private StringValue userName = null;
		private StringValue password = null;
		private StringValue authorization = null;
		private StringValue accept = null;
		private StringValue fromAddress = null;
		private StringValue ifModifiedSince = null;
		private StringValue referer = null;
		private StringValue pragma = null;
		private StringValue extraHeaders = null;
		/// <summary>
		/// Holds the first response line, which ReadResponse copies from receivedData. CheckStatus
		/// reads the reply code from it.
		/// </summary>
		private StringValue statusLine = null;

		// Transfer Settings
		private int port = DefaultPort;
		/// <summary>
		/// A private array filled by SetBodySegment. With any file at secondaryFilePath, its length
		/// adds to Content-Length.
		/// </summary>
		private byte[] body = ComponentBase.EmptyBytes;
		private StringValue contentType = null;
		private int proxyMode;
		private StringValue proxyUser = null;
		private StringValue proxyPassword = null;
		private StringValue proxyAuthorization = null;
        /// <summary>
        /// True when the owner is a MessageSource. In that case OpenConnection also accepts a URL
        /// with an empty scheme.
        /// </summary>
        protected internal bool IsTunnelled;
		/// <summary>
		/// Sets the defaults: HTTP/1.0, no proxy, no redirect following, and a 4096-byte response
		/// buffer cap. The base64 codec set up here is later used only by BuildBasicAuth.
		/// ResetProperties then clears all URL and header fields to empty strings.
		/// </summary>
		public HttpRequestControl(object owner_, object context) : base(owner_, context) {

			activeMethod = MethodNone;
			httpVersion = StringValue.FromText("HTTP/1.0");
			userAgent = StringValue.FromText("/Example Vendor's HTTP Control");
			proxyHost = StringValue.FromText("");
			proxyPort = 80;
			methodName = StringValue.FromText("");

			redirectMode = 0;
			bufferLimit = 4096;

			cookieNames = new ObjectList();
			cookieValues = new ObjectList();

			this.headerText = new ByteBuffer();
			this.responseBody = new ByteBuffer();
			redirectLocation = StringValue.FromText("");
            codec = new ContentCodec(null, new object());
			listener = null;
			if (owner_ is IHttpListener) {
				listener = (IHttpListener) owner_;
			}
            IsTunnelled = owner_ is MessageSource;
			// The buffer and line-length sizes are best effort. If the base rejects them, its own
			// defaults stay.
			try {
				this.SetInBufferSize(20000);
				this.SetMaxLineLength(20000);
			} catch (CoreException) {}
			codec.EncodingKind = ContentCodec.EncodingBase64;
			this.ResetProperties();
		}

		// Generic (state) Settings
		private int activeMethod;

		private StringValue httpVersion = null;

		private StringValue userAgent = null;
		private StringValue proxyHost = null;
		private int proxyPort;

		private StringValue methodName = null;
		/// <summary>
		/// Controls redirects. 0 ignores Location headers. 2 refuses an absolute Location whose
		/// scheme differs from the current one. Any other nonzero value follows every Location.
		/// </summary>
		private int redirectMode;
		// Redirects followed since the last BeginMethod; past MaxRedirects the redirect is the error.
		private int redirectCount;
		private const int MaxRedirects = 20;
		/// <summary>
		/// Cap in bytes on responseBody. 0 means no cap.
		/// </summary>
		private int bufferLimit;

		/// <summary>
		/// Parallel lists: the cookie at index i has its name in cookieNames and its value in
		/// cookieValues. AddCookie and ResizeCookies change both lists together, so their counts
		/// stay equal.
		/// </summary>
		private ObjectList cookieNames;
		private ObjectList cookieValues;

		public int GetProxyMode() { return proxyMode; }
		public void SetProxyMode(int value) {
			proxyMode = value;
		}

		/// <summary>
		/// Raw response header lines, each followed by CRLF. They are exposed through
		/// GetTransferredHeaders.
		/// </summary>
		private ByteBuffer headerText;
		private ByteBuffer responseBody;

		/// <summary>
		/// Set from a Location header while redirects are enabled. While it is non-empty, header,
		/// cookie, status and data events are withheld, and RunMethod uses it to start the next
		/// request.
		/// </summary>
		private StringValue redirectLocation;

		private ContentCodec codec;
		private IHttpListener listener;
		// HTTP Methods
		public void RequestGet(StringValue strURL) {
			this.SetRawUrl(strURL);
			this.BeginMethod(MethodGet);
		}

		public void RequestHead(StringValue strURL) {
			this.SetRawUrl(strURL);
			this.BeginMethod(MethodHead);
		}

		/// <summary>
		/// MethodNone routes to CancelOperation rather than sending a request.
		/// </summary>
		public void Cancel() {
			this.BeginMethod(MethodNone);
		}

		public void RequestPost(StringValue strURL) {
			this.SetRawUrl(strURL);
			this.BeginMethod(MethodPost);
		}

		public void RequestPut(StringValue strURL) {
			this.SetRawUrl(strURL);
			this.BeginMethod(MethodPut);
		}

		public void Reset() {
			this.BeginMethod(MethodReset);
		}

		public void AddCookie(StringValue nameArray, StringValue value) {
			cookieNames.Add(nameArray);
			cookieValues.Add(value);
		}

		/// <summary>
		/// The line terminator is set to CRLF so that the status line and each header line arrive
		/// as separate NotifyData calls. A configured proxy takes precedence over the URL. Without
		/// a proxy, only scheme "http" is accepted (or an empty scheme when tunnelled). For
		/// example, "https" with no proxy throws 153. An empty host throws 152 before any of these
		/// checks.
		/// </summary>
		private void OpenConnection() {
			base.SetEol(ComponentBase.CrLfPattern);
			if (host.Length() == 0) {
				throw new CoreException(152);
			}
			if (proxyHost.Length() > 0) {
				this.SetDestinationHost(proxyHost);
				SetDestinationPort(proxyPort);
			}
			else if (scheme.EqualsIgnoreCase("http")) {
				this.SetDestinationHost(host);
				SetDestinationPort(port);
			}
      	  	else if (scheme.EqualsIgnoreCase("") && IsTunnelled) {
         	    this.SetDestinationHost(host);
         	    SetDestinationPort(port);
            }
 			else {
				throw new CoreException(153);
			}
			this.RunReceiveLoop();
		}

		/// <summary>
		/// The order is connect, send the header block, wait for the status line, then parse the
		/// rest of the response.
		/// </summary>
		private void SendSimpleRequest(StringValue method) {
			this.OpenConnection();
			this.SendData(this.BuildRequest(method));
			this.WaitForResponse();
			this.ReadResponse();
		}

		/// <summary>
		/// BuildRequest ends with the blank line that closes the headers. When a body exists, those
		/// last 2 bytes are cut off, Content-Type and Content-Length are added, and the terminator
		/// is appended again. For example, a 10-byte body plus a 90-byte secondary file gives
		/// "Content-Length: 100". With no body, the request goes out unchanged.
		/// </summary>
		private void SendRequestWithBody(StringValue method) {
			this.OpenConnection();
			ByteBuffer request = new ByteBuffer().SetBuffer(this.BuildRequest(method));
			long datasize = body.Length + this.GetSecondaryFileLength();
			if (datasize > 0) {
				request.Truncate(request.Length() - 2);
				if (contentType.Length() > 0) {
					request.Append(MimeHeaderCodec.ToAsciiBytes(StringValue.Concat(StringValue.Concat(StringValue.FromText("Content-Type: "), contentType), ComponentBase.NewLine)));
				}
				if (datasize > 0) {
					request.Append(MimeHeaderCodec.ToAsciiBytes(StringValue.Concat(StringValue.FromText("Content-Length: " + datasize), ComponentBase.NewLine)));
				}
				request.Append(ComponentBase.CrLfPattern);
			}
			// receivedData is cleared under the lock before sending. This lets a status line that
			// arrives during the upload be seen afterwards, so WaitForResponse is skipped when it
			// is already set.
			try {
				ThreadLockHelper.AcquireLock(LockObject);
                try { receivedData = null; base.SetAcceptData(true); } finally { ThreadLockHelper.ReleaseLock(LockObject); }
				this.SendData(request.ToArray());
				if (datasize > 0) {
					fileOffset = 0;
					if (redirectLocation.Length() == 0) {
						this.NotifyStatusCode(0);
					}
					if (body.Length > 0) {
						base.SendChunk(body, 2);
					}
					if (secondaryFilePath.Length() > 0) {
						base.ReadSecondary(ConnectionBase.UseTempFiles, 2);
					}
					if (redirectLocation.Length() == 0) {
						this.NotifyProgress(0);
					}
				}
				ThreadLockHelper.AcquireLock(LockObject);
                try { if (receivedData == null) { this.WaitForResponse(); } } finally { ThreadLockHelper.ReleaseLock(LockObject); }
				this.ReadResponse();
			}
			catch (CoreException e) {
				if (PendingError == null) {
					PendingError = e;
				}
			}
		}

		/// <summary>
		/// The blocking loop drives NotifyData through the headers and body. The finally block
		/// closes any output file and runs CheckStatus even if the loop throws. The final progress
		/// event fires only if the body was reached and no redirect is pending.
		/// </summary>
		private void ReadResponse() {
			this.statusLine = receivedData;
			try
			{
				this.RunBlockingLoop();
			}
			finally
			{
				this.CloseFile();
				this.CheckStatus();
			}
			if (parseState == StateBody && redirectLocation.Length() == 0) {
				this.NotifyProgress(1);
			}
		}

		private void CheckStatus()  {
			int i = statusLine.IndexOfChar(' ');
			StringValue reply = StringValue.FromText((i == -1 ? "No reply code from server." : statusLine.SubstringFrom(i + 1)));
			if (!reply.StartsWithText("2")) {
				if ((activeMethod == MethodGet || activeMethod == MethodHead) && (reply.StartsWithText("304") || reply.StartsWithText("305")) || (redirectMode == 0 || redirectMode == 2 && redirectLocation.IndexOfText("://") != -1 && !redirectLocation.StartsWithText(StringValue.ToNativeString(StringValue.Concat(scheme, StringValue.FromText(":")))))) {
					redirectLocation = StringValue.FromText("");
				}
				throw new CoreException(151, reply);
			}
		}

		/// <summary>
		/// Returns 0 when no secondary file path is set. Otherwise it returns the file's length,
		/// which counts toward Content-Length.
		/// </summary>
		private long GetSecondaryFileLength()  {
			long l;
			if (secondaryFilePath.Length() == 0) {
				l = 0L;
			}
			else {
				l = (new FileEntry(StringValue.ToNativeString(secondaryFilePath))).Length();
			}
			return l;
		}

		/// <summary>
		/// Called once per line while the terminator is CRLF, then once per raw chunk after the
		/// headers end.
		/// </summary>
		public override void NotifyData(byte[] data, bool final_) {
			switch (parseState) {
			case StateStatusLine:
				// The status line goes to the base handler, and parsing moves on to headers.
				base.NotifyData(data, final_);
				parseState = StateHeaders;
				base.SetAcceptData(true);
				break;
			case StateHeaders:
				if (data.Length > 0) {
					this.headerText.Append(data).Append(ComponentBase.CrLfPattern);
					StringValue headerLine = MimeHeaderCodec.ToAsciiString(data);
					StringValue headerName = HeaderParser.ExtractHeaderName(headerLine);
					StringValue headerValue = HeaderParser.ExtractHeaderValue(headerLine);
					// Headers are reported only until a Location has been captured. Lines after it
					// are still recorded in headerText.
					if (redirectLocation.Length() == 0) {
						this.NotifyHeader(headerName, headerValue);
					}
					// The match is a lowercase prefix test, so any header name starting with
					// "location" sets the redirect target when redirects are enabled.
					if (redirectMode != 0 && headerName.ToLowerCase().StartsWith("location")) {
						redirectLocation = headerValue;
					}
					else if (headerName.ToLowerCase().StartsWith("set-cookie")) {
						// Parses name=value from the first token, then the attributes, until the
						// tokenizer runs out. The exception that ends the loop is swallowed, and
						// the cookie is reported with whatever was parsed so far. For example,
						// "id=7; Path=/; Secure" gives name id, value 7, path "/" and secure true.
						// Attributes without "=" get an empty value, and unknown attributes are
						// ignored.
						StringTokenizer tokenizer = new StringTokenizer(headerValue, StringValue.FromText(";"));
						StringValue expires = StringValue.FromText("");
						StringValue domain = StringValue.FromText("");
						StringValue cookiePath = StringValue.FromText("");
						bool secure = false;
						StringValue cookieName = StringValue.FromText("");
						StringValue cookieValue = StringValue.FromText("");
						try
						{
							StringValue token = tokenizer.NextToken().Trimmed();
							int eq = token.IndexOfText("=");
							cookieName = StringValue.FromText(token.SubstringRange(0, eq));
							cookieValue = StringValue.FromText(token.SubstringFrom(eq + 1));
							while(true) {
								token = tokenizer.NextToken().Trimmed();
								eq = token.IndexOfText("=");
								StringValue attrName = (eq == -1 ? token : StringValue.FromText(token.SubstringRange(0, eq)));
								StringValue attrValue = (eq == -1 ? StringValue.FromText("") : StringValue.FromText(token.SubstringFrom(eq + 1)));
								if (attrName.EqualsIgnoreCase("expires"))
								{
									expires = attrValue;
								}
								else if (attrName.EqualsIgnoreCase("domain"))
								{
									domain = attrValue;
								}
								else if (attrName.EqualsIgnoreCase("path"))
								{
									cookiePath = attrValue;
								}
								else if (attrName.EqualsIgnoreCase("secure"))
								{
									secure = true;
								}
							}
						}
						catch (System.Exception)
						{
						}
						this.NotifyCookie(cookieName, cookieValue, expires, domain, cookiePath, secure);
					}
				}
				else
				{
					// The empty line ends the headers. The output target is chosen only when no
					// redirect is pending. Clearing the terminator makes the base deliver the body
					// as raw chunks instead of lines.
					parseState = StateBody;
					bytesReceived = 0;
					if (redirectLocation.Length() == 0) {
						if (base.filePath.Length() > 0) {
							try {
								this.OpenFile();
								bodyTarget = TargetFile;
							} catch (CoreException exception) {
								// A failed file open is reported through NotifyError without
								// aborting the transfer. The body is then discarded.
								bodyTarget = TargetNone;
                                ((SocksClient)this).NotifyError(exception);
							}
						} else {
							bodyTarget = TargetBuffer;
						}
						this.NotifyStatusCode(1);
					}
					base.SetEol(ComponentBase.EmptyBytes);
				}
				break;
			case StateBody:
				// Appends only up to bufferLimit. For example, with a limit of 4096, 4000 bytes
				// already stored and a 200-byte chunk, the total becomes 4200 and limit = 4096 -
				// 4000 = 96 bytes are kept. Later chunks give a negative limit and are dropped.
				bytesReceived += data.Length;
				if (bodyTarget == TargetBuffer) {
					if (bufferLimit == 0 || bytesReceived <= bufferLimit) {
						this.responseBody.Append(data);
					}
					else
					{
						int limit = bufferLimit - (bytesReceived - data.Length);
						if (limit > 0)
						{
							this.responseBody.Append(data, 0, limit);
						}
					}
				} else if (bodyTarget == TargetFile) {
					try {
						base.WriteToFile(data, ComponentBase.EmptyBytes);
					} catch (CoreException exception) {
						bodyTarget = TargetNone;
                        ((SocksClient)this).NotifyError(exception);
					}
				}
				if (redirectLocation.Length() == 0) {
					// Reports the cumulative byte count along with this chunk.
					this.NotifyDataChunk(1, bytesReceived, data);
				}
				break;
			}
		}

		/// <summary>
		/// Clears the URL parts, headers, credentials, body, file paths and cookies. It leaves
		/// httpVersion, userAgent, the proxy host and port, redirectMode and bufferLimit as they
		/// are. An error from shrinking the cookie lists is ignored.
		/// </summary>
		private void ResetProperties() {
			port = DefaultPort;
			body = ComponentBase.EmptyBytes;
			rawUrl = scheme = host = path = contentType = userName = password = authorization = accept = fromAddress = ifModifiedSince = referer = pragma = extraHeaders = statusLine = secondaryFilePath = filePath = StringValue.FromText("");
			methodName = proxyUser = proxyPassword = proxyAuthorization = redirectLocation = StringValue.FromText("");
			try
			{
				this.ResizeCookies(0);
			}
			catch (CoreException)
			{
			}
		}

		private byte[] BuildRequest(StringValue method) {
			ByteBuilder request = new ByteBuilder(StringValue.ToNativeString(StringValue.Concat(method, StringValue.FromText(" "))));
			bool isDefaultPort = (this.port == DefaultPort);
			if (this.proxyHost.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(this.scheme, StringValue.FromText("://")), this.host)));
				if (!isDefaultPort) {
					request.Append(":" + this.port);
				}
			}
			// The automatic Host header is skipped only when extraHeaders itself begins with
			// "host:" (case-insensitive). A Host line placed later in extraHeaders does not count.
			StringValue headerStart = StringValue.FromText((extraHeaders.Length() > 4 ? extraHeaders.SubstringRange(0, 5) : ""));
			bool hasHostHeader = headerStart.EqualsIgnoreCase("host:");
			request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(this.path, StringValue.FromText(" ")), this.httpVersion), ComponentBase.NewLine)));
			if (!hasHostHeader) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("Host: "), this.host), StringValue.FromText((isDefaultPort ? "" : ":" + this.port))), ComponentBase.NewLine)));
			}
			if (this.authorization.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("Authorization: "), this.authorization), ComponentBase.NewLine)));
			}
			if (this.proxyAuthorization.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("Proxy-Authorization: "), this.proxyAuthorization), ComponentBase.NewLine)));
			}
			if (this.accept.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("Accept: "), this.accept), ComponentBase.NewLine)));
			}
			if (this.fromAddress.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("From: "), this.fromAddress), ComponentBase.NewLine)));
			}
			if (this.userAgent.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("User-Agent: "), this.userAgent), ComponentBase.NewLine)));
			}
			if (this.ifModifiedSince.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("If-Modified-Since: "), this.ifModifiedSince), ComponentBase.NewLine)));
			}
			if (this.referer.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("Referer: "), this.referer), ComponentBase.NewLine)));
			}
			if (this.pragma.Length() > 0) {
				request.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("Pragma: "), this.pragma), ComponentBase.NewLine)));
			}
			// All cookies are joined into one header, for example "Cookie: a=1; b=2".
			if (this.GetCookieCount() > 0) {
				request.Append("Cookie: ").Append(this.cookieNames.GetAt(0)).Append("=").Append(this.cookieValues.GetAt(0));
				int cnt = this.GetCookieCount();
				for (int i = 1; i < cnt; i++) {
					request.Append("; ").Append(this.cookieNames.GetAt(i)).Append("=").Append(this.cookieValues.GetAt(i));
				}
				request.Append(StringValue.ToNativeString(ComponentBase.NewLine));
			}
			if (this.extraHeaders.Length() > 0) {
				request.Append(StringValue.ToNativeString(this.extraHeaders));
			}
			// The closing blank line must stay last, because SendRequestWithBody removes its 2
			// bytes to insert the body headers.
			request.Append(StringValue.ToNativeString(ComponentBase.NewLine));
			return request.ToByteString().GetBytes();
		}

		// Generic (state) Settings
		public int GetActiveMethod() { return activeMethod; }

		/// <summary>
		/// Resets the redirect counter. Redirects recurse through RunMethod, which keeps counting
		/// without resetting it.
		/// </summary>
		public void BeginMethod(int value) {
			redirectCount = 0;
			this.RunMethod(value);
		}

		/// <summary>
		/// Only one method may be active: a second start while busy throws 154. The response state
		/// is cleared, and a non-empty methodName replaces the default verb. In the finally block,
		/// a pending 151 with a captured Location is retried at the new URL. An absolute Location
		/// replaces the whole URL, and a relative one replaces only the path. Since redirectCount++
		/// &lt; MaxRedirects is tested, at most 20 retries happen before the error is rethrown.
		/// </summary>
		private void RunMethod(int state) {
			if (state == MethodNone) {
				this.CancelOperation();
			} else {
				ThreadLockHelper.AcquireLock(LockObject);
                try 
                {
                    if (activeMethod != MethodNone) { throw new CoreException(154); } this.ResetTicks(); activeMethod = state;
                }
                finally { ThreadLockHelper.ReleaseLock(LockObject); }
                statusLine = StringValue.FromText(""); redirectLocation = StringValue.FromText(""); parseState = StateStatusLine; headerText.Reset(); responseBody.Reset();
				try {
					switch (state) {
					case MethodGet:
						SendSimpleRequest( (methodName.Length() > 0 ? methodName : StringValue.FromText("GET") ));
						break;
					case MethodPost:
						SendRequestWithBody( (methodName.Length() > 0 ? methodName : StringValue.FromText("POST") ));
						break;
					case MethodPut:
						SendRequestWithBody( (methodName.Length() > 0 ? methodName : StringValue.FromText("PUT") ));
						break;
					case MethodHead:
						SendSimpleRequest( (methodName.Length() > 0 ? methodName : StringValue.FromText("HEAD") ));
						break;
					case MethodReset:
						this.ResetProperties();
						break;
					}
				} catch (CoreException e) {
					if (this.PendingError == null) {
						this.PendingError = e;
					}
				} finally {
					this.CloseFile();
					ThreadLockHelper.AcquireLock(LockObject);
                    try {
                	activeMethod = MethodNone;
                    if (PendingError != null) 
                    {
                        if (PendingError.GetCode() == 151 && redirectLocation.Length() > 0 && redirectCount++ < MaxRedirects)         
                        {
                            if (redirectLocation.IndexOfText("://") != -1) {
                                this.SetRawUrl(redirectLocation);
                            } else {
                                this.SetPath(redirectLocation);
                            }
                            try { ((SocksClient)this).StartConnection(false, 0L); } catch (CoreException) { }
                            this.RunMethod(state);
                        } else {
                            // For error code 201, the connection is also restarted, ignoring any
                            // failure, before rethrowing.
                            if (PendingError.GetCode() == 201) {
                                try { ((SocksClient)this).StartConnection(false, 0L); } catch (CoreException) { }
                            }
                            throw PendingError;
                        }
                    }
                    } finally { ThreadLockHelper.ReleaseLock(LockObject); }
				}
			}
		}

		// State Settings
		public StringValue GetRawUrl() { return rawUrl; }

		/// <summary>
		/// A null URL is treated as empty. In both cases the URL is split into its parts again.
		/// </summary>
		public void SetRawUrl(StringValue value) {
			if (value == null) {
				rawUrl = ComponentBase.EmptyBuffer;
				this.ParseUrl();
				return;
			}
			rawUrl = value;
			this.ParseUrl();
		}

		/// <summary>
		/// NameValuePair splits the raw URL. ApplyUrl reads Name as the scheme, Value as the host,
		/// Index as the port and Label as the path.
		/// </summary>
		private void ParseUrl()  {
			NameValuePair parsedUrl = null;
			if (null == parsedUrl) {
				parsedUrl = new NameValuePair(rawUrl);
			}
			this.ApplyUrl(parsedUrl);
		}

		/// <summary>
		/// Forces a leading "/" on the path before rebuilding. For example, SetPath("a") becomes
		/// "/a".
		/// </summary>
		private void BuildUrl() {
			NameValuePair builtUrl = null;
			if (!path.StartsWithText("/")) {
				path = StringValue.Concat(StringValue.FromText("/"), path);
			}
			if (null == builtUrl) {
				builtUrl = new NameValuePair(scheme, host, port, path);
			}
			this.ApplyUrl(builtUrl);
		}

		/// <summary>
		/// The host check compares references, not text. Any new host object therefore triggers
		/// OpenOrClose(false), with errors ignored. A port of -1 falls back to 80. port is read
		/// back from the base, so it holds whatever the base accepted. An empty path becomes "/".
		/// </summary>
		private void ApplyUrl(NameValuePair url)  {
			if ((object)host != (object)url.Value) {
				try {
					((SocksClient)this).OpenOrClose(false);
				} catch (CoreException) {
				}
			}
			scheme = url.Name;
			host = url.Value;
			try {
				SetDestinationPort((url.Index != -1 ? url.Index : DefaultPort));
			} catch (CoreException) {
			}
			port = this.GetDestinationPort();
			path = url.Label;
			if (path.Length() == 0) {
				path = StringValue.FromText("/");
			}
		}

		public StringValue GetScheme() { return scheme; }

		public void SetScheme(StringValue value) {
			if (value == null) {
				scheme = ComponentBase.EmptyBuffer;
				this.BuildUrl();
				return;
			}
			scheme = value;
			this.BuildUrl();
		}

		public StringValue GetHost() { return host; }

		public void SetHost(StringValue value) {
			if (value == null) {
				host = ComponentBase.EmptyBuffer;
				this.BuildUrl();
				return;
			}
			host = value;
			this.BuildUrl();
		}

		public int GetPort() { return port; }

		public void SetPort(int value) {
			port = value;
			this.BuildUrl();
		}

		public StringValue GetPath() { return path; }

		public void SetPath(StringValue value) {
			if (value == null) {
				path = ComponentBase.EmptyBuffer;
				this.BuildUrl();
				return;
			}
			path = value;
			this.BuildUrl();
		}

		public StringValue GetProxyUser() { return proxyUser; }

		/// <summary>
		/// Recomputes the Basic proxy credentials from the current user and password, and passes
		/// the user to the firewall settings. SetProxyPassword does the same for the password.
		/// </summary>
		public void SetProxyUser(StringValue value) {
			if (value == null) {
				proxyUser = ComponentBase.EmptyBuffer;
			} else {
				proxyUser = value;
			}
			proxyAuthorization = this.BuildBasicAuth(proxyUser, proxyPassword);
			this.SetFirewallUser(proxyUser);
		}

		public StringValue GetProxyPassword() { return proxyPassword; }

		public void SetProxyPassword(StringValue value) {
			if (value == null) {
				proxyPassword = ComponentBase.EmptyBuffer;
			} else {
				proxyPassword = value;
			}
			proxyAuthorization = this.BuildBasicAuth(proxyUser, proxyPassword);
			this.SetFirewallPassword(proxyPassword);
		}

		public StringValue GetProxyAuth() { return proxyAuthorization; }

		/// <summary>
		/// A value set here is replaced the next time SetProxyUser or SetProxyPassword is called.
		/// </summary>
		public void SetProxyAuth(StringValue value) {
			if (value == null) {
				proxyAuthorization = ComponentBase.EmptyBuffer;
				return;
			}
			proxyAuthorization = value;
		}

		// Firewall
		public StringValue GetProxyServer() { return proxyHost; }

		public void SetProxyServer(StringValue value) {
			if (value == null) {
				proxyHost = ComponentBase.EmptyBuffer;
				return;
			}
			proxyHost = value;
		}

		public int GetProxyPort() { return proxyPort; }

		public void SetProxyPort(int value) {
			proxyPort = value;
		}

		// Transfer Settings
		public byte[] GetBody() { return body; }

		public void SetBody(byte[] value) {
			if (value == null) {
				value = ComponentBase.EmptyBytes;
			}
			this.SetBodySegment(value, 0, value.Length);
		}

		/// <summary>
		/// Copies count bytes from start into a new array. A null source gives an empty body.
		/// </summary>
		public void SetBodySegment(byte[] value, int start, int count) {
			if (value == null) {
				body = ComponentBase.EmptyBytes;
			} else {
				body = new byte[count];
				SystemHelper.CopyArray(value, start, body, 0, count);
			}
		}

		public StringValue GetContentType() { return contentType; }

		public void SetContentType(StringValue value) {
			if (value == null) {
				contentType = ComponentBase.EmptyBuffer;
				return;
			}
			contentType = value;
		}

		/// <summary>
		/// Returns "Basic " followed by base64 of "user:pw". For example, user "a" and password "b"
		/// give "Basic YTpi". When both are empty, it returns an empty string, so no header is
		/// sent. An encoding error is ignored, and the result then uses whatever encoded data the
		/// codec holds.
		/// </summary>
		private StringValue BuildBasicAuth(StringValue user, StringValue pw)  {
			StringValue retval_;
			if (user.Length() == 0 && pw.Length() == 0) {
				retval_ = StringValue.FromText("");
			}
			else {
				codec.SetDecodedData(MimeHeaderCodec.ToDefaultBytes(StringValue.Concat(StringValue.Concat(user, StringValue.FromText(":")), pw)));
				try {
					codec.Run(ContentCodec.StateEncodeBuffer);
				} catch (CoreException) {
				}
				retval_ = StringValue.Concat(StringValue.FromText("Basic "), MimeHeaderCodec.ToAsciiString(codec.GetEncodedData()));
			}
			return retval_;
		}

		public StringValue GetUser() { return userName; }

		public void SetUser(StringValue value) {
			if (value == null) {
				userName = ComponentBase.EmptyBuffer;
			} else {
				userName = value;
			}
			// Any change to the user or password rebuilds the Authorization value. This replaces a
			// value set earlier through SetAuthHeader.
			authorization = this.BuildBasicAuth(userName, password);
		}

		public StringValue GetPassword() { return password; }

		public void SetPassword(StringValue value) {
			if (value == null) {
				password = ComponentBase.EmptyBuffer;
			} else {
				password = value;
			}
			authorization = this.BuildBasicAuth(userName, password);
		}

		public StringValue GetAuthHeader() { return authorization; }

		public void SetAuthHeader(StringValue value) {
			if (value == null) {
				authorization = ComponentBase.EmptyBuffer;
				return;
			}
			authorization = value;
		}

		// Send Header Settings
		public StringValue GetAccept() { return accept; }

		public void SetAccept(StringValue value) {
			if (value == null) {
				accept = ComponentBase.EmptyBuffer;
				return;
			}
			accept = value;
		}

		public StringValue GetFrom() { return fromAddress; }

		public void SetFrom(StringValue value) {
			if (value == null) {
				fromAddress = ComponentBase.EmptyBuffer;
				return;
			}
			fromAddress = value;
		}

		public StringValue GetUserAgent() { return userAgent; }

		public void SetUserAgent(StringValue value) {
			if (value == null) {
				userAgent = ComponentBase.EmptyBuffer;
				return;
			}
			userAgent = value;
		}

		public StringValue GetIfModifiedSince() { return ifModifiedSince; }

		public void SetIfModifiedSince(StringValue value) {
			if (value == null) {
				ifModifiedSince = ComponentBase.EmptyBuffer;
				return;
			}
			ifModifiedSince = value;
		}

		public StringValue GetReferer() { return referer; }

		public void SetReferer(StringValue value) {
			if (value == null) {
				referer = ComponentBase.EmptyBuffer;
				return;
			}
			referer = value;
		}

		public StringValue GetPragma() { return pragma; }

		public void SetPragma(StringValue value) {
			if (value == null) {
				pragma = ComponentBase.EmptyBuffer;
				return;
			}
			pragma = value;
		}

		public StringValue GetOtherHeaders() { return extraHeaders; }

		public void SetOtherHeaders(StringValue value) {
			extraHeaders = ConnectionBase.ExtractBody(value);
		}

		// Receive Header Settings
		public StringValue GetStatusLine() { return statusLine; }

		public StringValue GetHttpVersion() { return httpVersion; }

		public void SetHttpVersion(StringValue value) {
			if (value == null) {
				httpVersion = ComponentBase.EmptyBuffer;
				return;
			}
			httpVersion = value;
		}

		public int GetRedirectMode() { return redirectMode; }

		public void SetRedirectMode(int value) {
			redirectMode = value;
		}

		public int GetBufferLimit() { return bufferLimit; }

		public void SetBufferLimit(int value) {
			// Negative values become 0, which means unlimited.
			bufferLimit = (value > 0 ? value : 0);
		}

		public int GetCookieCount() { return cookieNames.Count(); }

		public void ResizeCookies(int newCount) {
			// Negative counts become 0, and both cookie lists are resized to the same count.
			int count = (newCount > 0 ? newCount : 0);
			cookieNames.SetCount(count);
			cookieValues.SetCount(count);
		}

		internal void ValidateCookieIndex(int index) {
			// Takes a zero-based index and throws 301 when it is outside the cookie list.
			if (index < 0 || index >= cookieNames.Count()) {
				throw new CoreException(301);
			}
		}

		public StringValue GetCookieName(int index) {
			// Public cookie indexes start at 1: index 1 maps to slot 0, and index 0 throws 301.
			this.ValidateCookieIndex(index = index - 1);
			return StringValue.FromText(cookieNames.GetAt(index).ToString());
		}

		public void SetCookieName(int index, StringValue value) {
			this.ValidateCookieIndex(index = index - 1);
			cookieNames.SetAt(value, index);
		}

		public StringValue GetCookieValue(int index) {
			this.ValidateCookieIndex(index = index - 1);
			return StringValue.FromText(cookieValues.GetAt(index).ToString());
		}

		public void SetCookieValue(int index, StringValue value) {
			this.ValidateCookieIndex(index = index - 1);
			cookieValues.SetAt(value, index);
		}

		public StringValue GetMethodName() { return methodName; }

		public void SetMethodName(StringValue value) {
			methodName = (value == null ? ComponentBase.EmptyBuffer : value);
		}

		public byte[] GetResponseBody() { return responseBody.ToArray(); }

		public StringValue GetTransferredHeaders() { return headerText.ToStringValue(); }

		/// <summary>
		/// Tells the listener the connection result: the error code and description, or 0 and "OK"
		/// on success.
		/// </summary>
		public override void NotifyConnectResult(CoreException e)  {
			base.NotifyConnectResult(e);
			if (listener != null) {
				if (e != null) {
					listener.OnConnected(e.GetCode(), e.GetDescription());
				} else {
					listener.OnConnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException e)  {
			base.NotifyDisconnect(e);
			if (this.listener != null) {
				if (e != null) {
					this.listener.OnDisconnected(e.GetCode(), e.GetDescription());
				} else {
					this.listener.OnDisconnected(0, StringValue.FromText("OK"));
				}
			}
		}

		/// <summary>
		/// This and the following listener events are suppressed once PendingError is set.
		/// NotifyError is the exception.
		/// </summary>
		public virtual void NotifyHeader(StringValue requestLine, StringValue requestHeaders)  {
			if (this.listener != null && this.PendingError == null) {
				this.listener.OnHeader(requestLine, requestHeaders);
			}
		}

		public virtual void NotifyStatusCode(int direction)  {
			if (this.listener != null && this.PendingError == null) {
				this.listener.OnStartTransfer(direction);
			}
		}

		/// <summary>
		/// Forwards raw packets with 0 as the first argument. Body chunks use 1 and the running
		/// byte count instead.
		/// </summary>
		public override void OnPacket(int direction, byte[] data)  {
			this.NotifyDataChunk(0, direction, data);
		}

		public virtual void NotifyDataChunk(int request, int direction, byte[] data)  {
			if (this.listener != null && this.PendingError == null) {
				this.listener.OnTransfer(request, direction, data);
			}
		}

		public virtual void NotifyProgress(int direction)  {
			if (this.listener != null && this.PendingError == null) {
				this.listener.OnEndTransfer(direction);
			}
		}

		public override void NotifyError(CoreException e)  {
			if (this.listener != null) {
				this.listener.OnError(e.GetCode(), e.GetDescription());
			}
		}

		/// <summary>
		/// The arguments arrive from NotifyData in this order: cookie name, value, expires, domain,
		/// path and the secure flag.
		/// </summary>
		public virtual void NotifyCookie(StringValue target, StringValue dstart, StringValue dstop, StringValue customData, StringValue customDataEnd, bool finaldata)  {
			if (this.listener != null && this.PendingError == null) {
				this.listener.OnSetCookie(target, dstart, dstop, customData, customDataEnd, finaldata);
			}
		}
	}
}

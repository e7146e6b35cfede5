/*
 * Builds, sends and reads SOAP messages over HTTP, and separately decodes and writes a byte stream
 * that carries IAC command sequences. SoapClient keeps a method name, namespace, parameters and
 * namespace declarations. BuildEnvelope turns them into the request body, the inherited HTTP POST
 * sends it, and ParseFault loads the response into the markup parser and copies the first Body
 * element's children back into the parameter lists. Every public SoapClient action goes through
 * RunAction, which lets one run at a time and rethrows any recorded error. ByteFrameDecoder runs a
 * state machine over each received chunk, separating plain data from commands, option requests and
 * subnegotiation blocks, and hands each to its listener.
 */
using System;

using nsoftware.core.Interop;

namespace nsoftware.core
{
	/// <summary>
	/// Request settings stay in the fields below until RunAction uses them. The parameter lists
	/// keep slot 0 as the return-value slot while a request is built, and hold the parsed response
	/// elements after ParseFault.
	/// </summary>
	internal class SoapClient : HttpRequestControl
	{
		internal const int StateStart = 1;
		internal const int StateBody = 3;
		internal const int StateHeader = 4;
		internal const int StateFault = 5;
		/// <summary>
		/// Holds the parsed response tree. The X* and Read* accessors report its current position,
		/// so they reflect the last NavigateTo made by any method here, the fault getters included.
		/// </summary>
		private MarkupParser parser;
		/// <summary>
		/// Set only when the creator implements ISoapListener; each Notify override checks it for
		/// null and otherwise drops the event.
		/// </summary>
		private ISoapListener listener;
		/// <summary>
		/// Zero when idle, otherwise the action code RunAction is running; it is read and written
		/// under LockObject.
		/// </summary>
		private int activeMethod = 0;
		private int sequenceNumber = 0;
		/// <summary>
		/// Parallel prefix and URI lists. Entry 0 is the envelope prefix and namespace; later
		/// entries become extra xmlns declarations on the Envelope tag.
		/// </summary>
		private ObjectList attributeNames = new ObjectList();
		private ObjectList attributeValues = new ObjectList();
		private StringValue encodingStyle = EncodingNamespace;
		private StringValue header = StringValue.FromText("");
		private StringValue methodName = StringValue.FromText("");
		private StringValue methodNamespace = StringValue.FromText("");
		private StringValue soapAction = StringValue.FromText("");
		/// <summary>
		/// Parallel lists of element name, text and raw attribute text. Index 0 is the return-value
		/// slot; indices 1 and up are request parameters.
		/// </summary>
		private ObjectList paramNames = new ObjectList();
		private ObjectList paramValues = new ObjectList();
		private ObjectList paramAttributes = new ObjectList();

		public SoapClient(object creator, object data) : base(creator, data)
		{
			if (creator is ISoapListener)
			{
				listener = (ISoapListener)creator;
			}

			SetBufferLimit(0);

			SetContentType(StringValue.FromText("text/xml"));
			parser = new MarkupParser(null, data);
			// A CoreException while configuring the parser is swallowed, so construction goes on.
			// ResizeParams(0) leaves each parameter list holding only slot 0.
			try
			{
				parser.SetXmlMode(true);
				parser.SetBuildingTree(true);
				ResizeParams(0);
			}
			catch (CoreException)
			{
			}
			// Seeds namespace entry 0 with the default envelope prefix and namespace that
			// BuildEnvelope reads.
			attributeNames.Add(EnvelopePrefix);
			attributeValues.Add(EnvelopeNamespace);
		}

		/// <summary>
		/// The public actions below only choose an action code for RunAction: 0 cancel, 1 build and
		/// send, 2 clear, 3 build only, 4 send the existing body, 5 parse the response.
		/// </summary>
		public void WriteEnvelope()
		{
			BeginMethod(3);
		}

		public void EvalPacket()
		{
			BeginMethod(5);
		}

		public void Cancel()
		{
			BeginMethod(0);
		}

		public void Clear()
		{
			BeginMethod(2);
		}

		public void SendPacket()
		{
			BeginMethod(4);
		}

		public void SendRequest()
		{
			BeginMethod(1);
		}

		public void AddParameter(StringValue name, StringValue value)
		{
			// ParamCount excludes slot 0, so the next free index is ParamCount()+1. With two
			// parameters the lists hold 3 entries, i is 3, and ResizeParams(3) grows them to 4.
			int i = ParamCount() + 1;
			ResizeParams(i);
			SetParamName(i, name);
			SetParamValue(i, value);
		}

		public int GetActiveMethod()
		{
			return activeMethod;
		}

		public StringValue SoapAction()
		{
			return soapAction;
		}

		public void SoapAction(StringValue newValue)
		{
			soapAction = newValue != null ? newValue : ComponentBase.EmptyBuffer;
		}

		public StringValue MethodName()
		{
			return methodName;
		}

		public void MethodName(StringValue newValue)
		{
			methodName = newValue != null ? newValue : ComponentBase.EmptyBuffer;
			// Rebuilds SoapAction as namespace#name, overwriting any value set through SoapAction.
			// With namespace urn:x and name Add it becomes urn:x#Add, so set SoapAction after
			// these two if a different header is needed.
			soapAction = StringValue.Concat(StringValue.Concat(methodNamespace, StringValue.FromText("#")), methodName);
		}

		public StringValue MethodNamespace()
		{
			return methodNamespace;
		}

		public void MethodNamespace(StringValue newValue)
		{
			methodNamespace = newValue != null ? newValue : ComponentBase.EmptyBuffer;
			soapAction = StringValue.Concat(StringValue.Concat(methodNamespace, StringValue.FromText("#")), methodName);
		}

		/// <summary>
		/// Takes a zero-based index. The public namespace accessors subtract one first, so they
		/// accept 1 through GetNamespaceCount() and throw 170 otherwise.
		/// </summary>
		private void ValidateAttributeIndex(int index)
		{
			if (index < 0 || index >= attributeValues.Count())
			{
				throw new CoreException(170);
			}
		}

		public int GetNamespaceCount()
		{
			return attributeValues.Count();
		}

		public void SetNamespaceCount(int count)
		{
			// Negative counts clamp to zero, and both lists are resized together so prefixes and
			// URIs stay paired. With zero entries BuildEnvelope falls back to the default prefix
			// and namespace.
			if (count < 0)
			{
				count = 0;
			}
			attributeNames.SetCount(count);
			attributeValues.SetCount(count);
		}

		public StringValue GetNamespacePrefix(int index)
		{
			index--;
			ValidateAttributeIndex(index);
			return (StringValue)attributeNames.GetAt(index);
		}

		public void SetNamespacePrefix(int index, StringValue value)
		{
			index--;
			ValidateAttributeIndex(index);
			attributeNames.SetAt(value, index);
		}

		public StringValue GetNamespaceUri(int index)
		{
			index--;
			ValidateAttributeIndex(index);
			return (StringValue)attributeValues.GetAt(index);
		}

		public void SetNamespaceUri(int index, StringValue value)
		{
			index--;
			ValidateAttributeIndex(index);
			attributeValues.SetAt(value, index);
		}

		public int ParamCount()
		{
			// The count minus slot 0. ResizeParams adds that slot back, so ParamCount() and
			// ResizeParams(n) use the same numbering.
			return paramNames.Count() - 1;
		}

		public void ResizeParams(int count)
		{
			// Adds one for slot 0, so ResizeParams(0) keeps only the return-value slot; -1 or
			// lower leaves the lists empty.
			count++;
			if (count < 0)
			{
				count = 0;
			}
			paramNames.SetCount(count);
			paramValues.SetCount(count);
			paramAttributes.SetCount(count);
		}

		/// <summary>
		/// Parameter indices are used as given, unlike the namespace accessors, so index 0 reaches
		/// the return-value slot.
		/// </summary>
		private void ValidateParamIndex(int index)
		{
			if (index < 0 || index >= paramNames.Count())
			{
				throw new CoreException(170);
			}
		}

		public StringValue GetParamAttribute(int index)
		{
			ValidateParamIndex(index);
			return (StringValue)paramAttributes.GetAt(index);
		}

		public void SetParamAttribute(int index, StringValue value)
		{
			ValidateParamIndex(index);
			paramAttributes.SetAt(value, index);
		}

		public StringValue GetParamName(int index)
		{
			ValidateParamIndex(index);
			return (StringValue)paramNames.GetAt(index);
		}

		public void SetParamName(int index, StringValue value)
		{
			ValidateParamIndex(index);
			paramNames.SetAt(value, index);
		}

		public StringValue GetParamValue(int index)
		{
			ValidateParamIndex(index);
			return (StringValue)paramValues.GetAt(index);
		}

		public void SetParamValue(int index, StringValue value)
		{
			ValidateParamIndex(index);
			paramValues.SetAt(value, index);
		}

		public StringValue GetReturnValue()
		{
			// Returns slot 0, which after ParseFault holds the first response element's text. A
			// missing slot gives an empty string instead of an exception.
			try
			{
				return GetParamValue(0);
			}
			catch (CoreException)
			{
				return StringValue.FromText("");
			}
		}

		public StringValue EncodingStyle()
		{
			return encodingStyle;
		}

		public void EncodingStyle(StringValue newValue)
		{
			encodingStyle = newValue != null ? newValue : ComponentBase.EmptyBuffer;
		}

		public StringValue Header()
		{
			return header;
		}

		public void SetHeader(StringValue newValue)
		{
			header = newValue != null ? newValue : ComponentBase.EmptyBuffer;
		}

		public StringValue GetSoapPacket()
		{
			// Prefers the request body. RunAction clears it after each send, so after SendRequest
			// or SendPacket this returns the response body decoded as UTF-8.
			byte[] body = GetBody();
			byte[] text = body.Length > 0 ? body : GetResponseBody();
			return MimeHeaderCodec.ToUtf8String(text);
		}

		public void SetSoapPacket(StringValue newValue)
		{
			// Null stores an empty byte array; otherwise the text is stored as UTF-8 for
			// SendPacket to post unchanged.
			base.SetBody(newValue != null ? MimeHeaderCodec.ToUtf8Bytes(newValue) : ComponentBase.EmptyBytes);
		}

		public int GetValueFormat()
		{
			return sequenceNumber;
		}

		public void SetValueFormat(int newValue)
		{
			sequenceNumber = newValue;
		}

		public int GetFlags()
		{
			return parser.GetErrorFlags();
		}

		public void SetFlags(int value)
		{
			parser.SetErrorFlags(value);
		}

		/// <summary>
		/// These accessors read the parser's current element, so call SelectNode first to position
		/// it.
		/// </summary>
		public int GetXAttrCount()
		{
			return parser.GetAttributeCount();
		}

		public StringValue GetXAttrName(int index)
		{
			return parser.GetAttributeLocalName(index);
		}

		public StringValue GetXAttrNamespace(int index)
		{
			return parser.GetAttributeNamespaceAt(index);
		}

		public StringValue GetXAttrPrefix(int index)
		{
			return parser.GetAttributePrefix(index);
		}

		public StringValue GetXAttrValue(int index)
		{
			return parser.GetAttributeValueAt(index);
		}

		public int ChildNodeCount()
		{
			return parser.GetCurrentChildCount();
		}

		public StringValue GetXElement()
		{
			return parser.GetCurrentName();
		}

		public StringValue GetXNamespace()
		{
			return parser.GetCurrentNamespace();
		}

		public StringValue GetXParent()
		{
			return parser.GetParentName();
		}

		public StringValue ReadSelectedPath()
		{
			return parser.GetCurrentFullPath();
		}

		public void SelectNode(StringValue path)
		{
			// Moves the current position that the X* and Read* accessors report.
			parser.NavigateTo(path);
		}

		public StringValue ReadNodeKind()
		{
			return parser.GetCurrentLocalName();
		}

		public StringValue ReadCurrentValue()
		{
			return parser.GetCurrentContent();
		}

		public void BeginMethod(int action)
		{
			RunAction(action);
		}

		private void RunAction(int action)
		{
			// Action 0 skips the lock and the busy check, so it runs even while another action
			// holds activeMethod.
			if (action == 0)
			{
				CancelOperation();
				return;
			}

			// Checking and claiming activeMethod under one lock lets only one action run at a
			// time; a second caller gets error 168 instead of running alongside the first.
			ThreadLockHelper.AcquireLock(LockObject);

			try
			{
				if (activeMethod != 0)
				{
					throw new CoreException(168);
				}

				ResetTicks();

				activeMethod = action;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}

			try
			{
				switch (action)
				{
				// Full request: build the body, add the SOAPAction header and POST. The request
				// body is then dropped so GetSoapPacket returns the response, and the response is
				// parsed.
				case 1:
					BuildEnvelope();
					SetOtherHeaders(StringValue.Concat(StringValue.FromText("SOAPAction: "), soapAction));
					base.BeginMethod(MethodPost);
					base.SetBody(null);
					ParseFault();
					break;
				// Discards the body, the parsed tree and every parameter except slot 0 before
				// resetting the inherited HTTP state.
				case 2:
					base.SetBody(null);
					parser.ResetParser();
					ResizeParams(0);
					base.BeginMethod(MethodReset);
					break;
				case 3:
					BuildEnvelope();
					break;
				// Posts whatever body is already set, such as one from WriteEnvelope or
				// SetSoapPacket, without rebuilding it.
				case 4:
					SetOtherHeaders(StringValue.Concat(StringValue.FromText("SOAPAction: "), soapAction));
					base.BeginMethod(MethodPost);
					base.SetBody(null);
					break;
				// Parses the response body already held, without sending anything.
				case 5:
					ParseFault();
					break;
				default:
					break;
				}
			}
			catch (CoreException ex)
			{
				// Keeps the first error if one is already pending, so a later failure does not
				// hide the earlier cause.
				if (PendingError == null)
				{
					PendingError = ex;
				}
			}
			finally
			{
				// activeMethod is reset under the lock even when the action failed, so a following
				// action is not refused with 168.
				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					activeMethod = 0;

					if (PendingError != null)
					{
						// On error code 201, StartConnection(false, 0L) runs before the error is
						// rethrown. Its own failures are ignored, so the original error still
						// reaches the caller.
						if (PendingError.GetCode() == 201)
						{
							try
							{
								StartConnection(false, 0L);
							}
							catch (CoreException)
							{
							}
						}
						throw PendingError;
					}
				}
				finally
				{
					ThreadLockHelper.ReleaseLock(LockObject);
				}
			}
		}

		internal void BuildEnvelope()
		{
			// Method name and namespace are both required (errors 11171 and 11172) because they
			// form the method element and its xmlns:m.
			if (methodName.Length() == 0)
			{
				throw new CoreException(11171);
			}

			if (methodNamespace.Length() == 0)
			{
				throw new CoreException(11172);
			}

			// Namespace entry 0 supplies the envelope prefix and URI; the defaults are used when
			// the lists are empty.
			StringValue prefix = (attributeNames.Count() == 0) ? EnvelopePrefix : (StringValue)attributeNames.GetAt(0);

			StringValue envelopeNamespace = (attributeValues.Count() == 0) ? EnvelopeNamespace : (StringValue)attributeValues.GetAt(0);

			ByteBuilder builder = new ByteBuilder();
			// With defaults, method Add in urn:x and one parameter a=1, the result is
			// <SOAP-ENV:Envelope xmlns:SOAP-ENV="…"
			// SOAP-ENV:encodingStyle="…"><SOAP-ENV:Body><m:Add
			// xmlns:m="urn:x"><a>1</a></m:Add></SOAP-ENV:Body></SOAP-ENV:Envelope>.
			builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("<"), prefix), StringValue.FromText(":Envelope xmlns:")), prefix), StringValue.FromText("=\"")), envelopeNamespace), StringValue.FromText("\""))));

			// An empty encoding style leaves the attribute out.
			if (encodingStyle.Length() > 0)
			{
				builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText(" "), prefix), StringValue.FromText(":encodingStyle=\"")), encodingStyle), StringValue.FromText("\""))));
			}

			// Starts at 1 because entry 0 is already declared on the Envelope tag.
			for (int i = 1; i < attributeValues.Count(); i++)
			{
				builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText(" xmlns:"), (StringValue)attributeNames.GetAt(i)), StringValue.FromText("=\"")), (StringValue)attributeValues.GetAt(i)), StringValue.FromText("\""))));
			}

			builder.Append(">");

			// Header text goes in verbatim between the Header tags; an empty header leaves the
			// element out.
			if (header.Length() > 0)
			{
				builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("<"), prefix), StringValue.FromText(":Header>")), header), StringValue.FromText("</")), prefix), StringValue.FromText(":Header>"))));
			}

			builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("<"), prefix), StringValue.FromText(":Body>")), StringValue.FromText("<m:")), methodName), StringValue.FromText(" xmlns:m=\"")), methodNamespace), StringValue.FromText("\">"))));

			// Parameters become unprefixed children of m:methodName in index order from 1; slot 0
			// is not written.
			for (int i = 1; i < paramNames.Count(); i++)
			{
				StringValue n = (StringValue)paramNames.GetAt(i);

				if (n == null)
				{
					n = StringValue.FromText("");
				}

				StringValue v = (StringValue)paramValues.GetAt(i);

				if (v == null)
				{
					v = StringValue.FromText("");
				}

				StringValue w = (StringValue)paramAttributes.GetAt(i);

				// A non-empty attribute string gets a leading space so it sits inside the start
				// tag; null or empty adds nothing.
				w = (w != null) ? w.Length() != 0 ? StringValue.Concat(StringValue.FromText(" "), w) : ComponentBase.EmptyBuffer : ComponentBase.EmptyBuffer;

				// Names, attributes and values are concatenated as they are, with no escaping at
				// this point.
				builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("<"), n), w), StringValue.FromText(">")), v)));
				builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("</"), n), StringValue.FromText(">"))));
			}

			builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("</m:"), methodName), StringValue.FromText(">")), StringValue.FromText("</")), prefix), StringValue.FromText(":Body>"))));
			builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("</"), prefix), StringValue.FromText(":Envelope>"))));

			base.SetBody(MimeHeaderCodec.ToUtf8Bytes(builder.ToByteString()));
		}

		internal void ParseFault()
		{
			// Reloads the parser from the response body, replacing any tree and position left by
			// earlier navigation.
			parser.ResetParser();
			parser.FeedBytes(GetResponseBody());
			parser.VerifyNoOpenElements();

			// If the Fault element is found, the lookup succeeds and error 11173 is thrown and
			// rethrown. The lookup's own CoreException means there is no fault, and it is
			// swallowed.
			try
			{
				parser.NavigateTo(StringValue.FromText("/Envelope/Body/Fault"));
				throw new CoreException(11173);
			}
			catch (CoreException e)
			{
				if (e.GetCode() == 11173) throw;
			}

			// The lists are emptied completely, so the first response element lands in slot 0.
			// With children x and y, GetReturnValue gives x's text and ParamCount() is 1.
			paramNames.SetCount(0);
			paramValues.SetCount(0);
			paramAttributes.SetCount(0);

			// [1] selects the first element under Body, and its children become the results.
			parser.NavigateTo(StringValue.FromText("/Envelope/Body/[1]"));

			int count = parser.GetCurrentChildCount();

			for (int i = 1; i <= count; i++)
			{
				// Path steps are 1-based positions, so the loop runs from 1 through count
				// inclusive.
				parser.NavigateTo(StringValue.FromText("/Envelope/Body/[1]/[" + i + "]"));

				paramNames.Add(parser.GetCurrentName());
				paramValues.Add(parser.GetCurrentContent());
				// Attributes of response elements are not captured; each slot gets an empty string
				// so the three lists keep the same length.
				paramAttributes.Add(StringValue.FromText(""));
			}
		}

		public StringValue GetFaultCode()
		{
			// Like the other fault getters, this moves the parser's current position, and a
			// missing element gives an empty string.
			try
			{
				parser.NavigateTo(StringValue.FromText("/Envelope/Body/Fault/faultcode"));
				return parser.GetCurrentContent();
			}
			catch (CoreException)
			{
				return StringValue.FromText("");
			}
		}

		public StringValue GetFaultString()
		{
			try
			{
				parser.NavigateTo(StringValue.FromText("/Envelope/Body/Fault/faultstring"));
				return parser.GetCurrentContent();
			}
			catch (CoreException)
			{
				return StringValue.FromText("");
			}
		}

		public StringValue GetFaultActor()
		{
			try
			{
				parser.NavigateTo(StringValue.FromText("/Envelope/Body/Fault/faultactor"));
				return parser.GetCurrentContent();
			}
			catch (CoreException)
			{
				return StringValue.FromText("");
			}
		}

		public override void NotifyConnectResult(CoreException e)
		{
			// With no listener the event is dropped; a null exception is reported as code 0 with
			// the text OK.
			if (listener != null)
			{
				if (e != null)
				{
					listener.OnConnected(e.GetCode(), e.GetDescription());
				}
				else
				{
					listener.OnConnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException e)
		{
			if (listener != null)
			{
				if (e != null)
				{
					listener.OnDisconnected(e.GetCode(), e.GetDescription());
				}
				else
				{
					listener.OnDisconnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyError(CoreException e)
		{
			if (listener != null)
			{
				listener.OnError(e.GetCode(), e.GetDescription());
			}
		}

		public override void NotifyHeader(StringValue field, StringValue value)
		{
			if (listener != null)
			{
				listener.OnHeader(field, value);
			}
		}

		public override void NotifyCookie(StringValue name, StringValue value, StringValue expires, StringValue domain, StringValue path, bool secure)
		{
			if (listener != null)
			{
				listener.OnSetCookie(name, value, expires, domain, path, secure);
			}
		}

		public override void NotifyStatusCode(int type)
		{
			// The three transfer notifications fire only for type 1, and only while no error is
			// pending.
			if (type == 1 && listener != null && PendingError == null)
			{
				listener.OnStartTransfer();
			}
		}

		public override void NotifyDataChunk(int type, int statusCode, byte[] headers)
		{
			if (type == 1 && listener != null && PendingError == null)
			{
				listener.OnTransfer(statusCode);
			}
		}

		public override void NotifyProgress(int type)
		{
			if (type == 1 && listener != null && PendingError == null)
			{
				listener.OnEndTransfer();
			}
		}

		/// <summary>
		/// Defaults for namespace entry 0 and encodingStyle. Instance initializers above read them,
		/// which works because static fields are set before any constructor runs.
		/// </summary>
		private static StringValue EnvelopePrefix = StringValue.FromText("SOAP-ENV");
		private static StringValue EnvelopeNamespace = StringValue.FromText("http://schemas.xmlsoap.org/soap/envelope/");
		private static StringValue EncodingNamespace = StringValue.FromText("http://schemas.xmlsoap.org/soap/encoding/");
	}

	/// <summary>
	/// Separates data from IAC sequences in incoming chunks and writes such sequences out; each
	/// event reaches the listener through the virtual On* methods.
	/// </summary>
	internal class ByteFrameDecoder : ConnectionBase
	{
		internal const int PlainLimit = 23;
		internal const int ExtendedLimit = 992;
		/// <summary>
		/// segmentStart and segmentLength mark the run of plain bytes in input not yet copied.
		/// pending collects output bytes across escaped IACs until they are delivered.
		/// </summary>
		private int segmentStart;
		private int segmentLength;
		private byte[] pending;
		private byte[] input;
		/// <summary>
		/// Kept between NotifyData calls, so a sequence split across chunks resumes: 1 data, 2
		/// after IAC, 3 subnegotiation data, 4 IAC inside it, and 5 to 8 awaiting the option byte
		/// after DO, DONT, WILL or WONT.
		/// </summary>
		private int state = 1;
		private bool passThrough = false;
		private IDecoderListener listener = null;

		public ByteFrameDecoder(object creator, object data) : base(creator, data)
		{
			if (creator is IDecoderListener)
			{
				listener = (IDecoderListener)creator;
			}

			try
			{
				// Port 992 when the creator is a MessageSource, otherwise 23; a failure while
				// setting it is ignored.
				SetDestinationPort(creator is MessageSource ? 992 : 23);
			}
			catch (CoreException)
			{
			}
		}

		public void Connect(StringValue host)
		{
			ResetTicks();
			SetDestinationHost(host);
			OpenOrClose(true);
		}

		/// <summary>Sends urgent data: TCP out-of-band, on the connection's socket.</summary>
		public void SendUrgentDataRange(byte[] p, int pos, int len)
		{
			ResetTicks();
			// A missing socket raises error 0x475 before the lock is taken; any failure during the
			// send is wrapped in a CoreException.
			System.Net.Sockets.Socket s = GetSocketHandle() as System.Net.Sockets.Socket;
			if (s == null)
			{
				throw new CoreException(0x475);
			}
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				s.Send(p, pos, len, System.Net.Sockets.SocketFlags.OutOfBand);
			}
			catch (Exception e)
			{
				throw new CoreException(e);
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public void WriteTwoBytes(byte type, byte value)
		{
			ResetTicks();
			// Writes the three-byte sequence IAC, type, value.
			byte[] command = { Iac, type, value };
			base.WriteBytes(command);
		}

		public void SetPassThrough(bool b)
		{
			passThrough = b;
		}

		public bool IsPassThrough()
		{
			return passThrough;
		}

		public void SendUrgentData(byte[] p)
		{
			SendUrgentDataRange(p, 0, p.Length);
		}

		public void SendCommand(int type)
		{
			ResetTicks();
			// The (byte) cast keeps only the low 8 bits, so a type of 257 is sent as 1; the option
			// senders below cast the same way.
			byte[] command = { Iac, (byte)type };
			base.WriteBytes(command);
		}

		public void SendDoOption(int iCommand)
		{
			WriteTwoBytes(Do, (byte)iCommand);
		}

		public void SendDontOption(int iCommand)
		{
			WriteTwoBytes(Dont, (byte)iCommand);
		}

		public void SendWillOption(int iCommand)
		{
			WriteTwoBytes(Will, (byte)iCommand);
		}

		public void SendWontOption(int iCommand)
		{
			WriteTwoBytes(Wont, (byte)iCommand);
		}

		public void SendDoSubOption(byte[] p)
		{
			SendDoSubOptionRange(p, 0, p.Length);
		}

		public void SendDoSubOptionRange(byte[] p, int pos, int len)
		{
			ResetTicks();
			// Frames the payload as IAC SB, payload, IAC SE. The payload is written as given, so a
			// 255 byte inside it is not doubled here.
			byte[] b1 = { Iac, SubBegin };
			base.WriteBytes(b1);
			WriteRange(p, pos, len);
			byte[] b2 = { Iac, SubEnd };
			base.WriteBytes(b2);
		}

		private void AppendPending(int len)
		{
			// Appends the current run of input to pending and reserves len extra bytes at the end
			// for the caller to fill. When pending is null and there is nothing to copy, pending
			// stays null.
			byte[] newBuf = null;
			if (pending != null)
			{
				newBuf = new byte[pending.Length + segmentLength + len];
				SystemHelper.CopyArray(pending, 0, newBuf, 0, pending.Length);
				SystemHelper.CopyArray(input, segmentStart, newBuf, pending.Length, segmentLength);
			}
			else if (segmentLength + len > 0)
			{
				newBuf = new byte[segmentLength + len];
				SystemHelper.CopyArray(input, segmentStart, newBuf, 0, segmentLength);
			}
			pending = newBuf;
		}

		private void FlushPending()
		{
			// Delivers the collected data as one block and clears it. Calling it before a command
			// is reported keeps data ahead of that command.
			AppendPending(0);
			if (pending != null)
			{
				OnBlockReceived(pending);
				pending = null;
			}
		}

		public override void NotifyData(byte[] data, bool endofdata)
		{
			// The per-chunk buffers reset here; only state carries over from the previous chunk.
			segmentLength = segmentStart = 0;
			pending = null;
			input = data;
			for (int i = 0; i < data.Length; i++)
			{
				// With pass-through on, everything from segmentStart to the end of the chunk goes
				// out raw as one block, without IAC parsing.
				if (passThrough)
				{
					byte[] b = new byte[data.Length - segmentStart];
					SystemHelper.CopyArray(data, segmentStart, b, 0, b.Length);
					OnBlockReceived(b);
					return;
				}
				byte c = data[i];
				switch (state)
				{
				case 1: /* Normal */
					if (c == Iac)
					{
						state = 2;
					}
					else
					{
						segmentLength++;
					}
					break;
				case 2: /* IAC */
					// A doubled IAC is one escaped data byte. For the chunk a, b, 255, 255, c: ab
					// is copied plus one slot set to 255, c is then counted, and the final flush
					// delivers a b 255 c.
					if (c == Iac)
					{
						AppendPending(1);
						pending[pending.Length - 1] = Iac;
						segmentStart = i + 1;
						segmentLength = 0;
						state = 1;
					}
					else
					{
						// Any other byte after IAC is a command, so earlier data is flushed first
						// to keep the order.
						FlushPending();
						segmentStart = i + 1;
						segmentLength = 0;
						if (c == Do)
						{
							state = 5;
						}
						else if (c == Dont)
						{
							state = 6;
						}
						else if (c == Will)
						{
							state = 7;
						}
						else if (c == Wont)
						{
							state = 8;
						}
						else if (c == SubBegin)
						{
							state = 3;
						}
						else
						{
							// Commands other than the option and subnegotiation starts are
							// reported once, and normal data resumes.
							OnCodeReceived(c);
							state = 1;
						}
					}
					break;
				case 5: /* IAC DO */
					// The byte after DO, DONT, WILL or WONT is the option code; it is reported and
					// the data run restarts after it.
					OnDo(c);
					segmentStart = i + 1;
					segmentLength = 0;
					state = 1;
					break;
				case 6: /* IAC DONT */
					OnDont(c);
					segmentStart = i + 1;
					segmentLength = 0;
					state = 1;
					break;
				case 7: /* IAC WILL */
					OnWill(c);
					segmentStart = i + 1;
					segmentLength = 0;
					state = 1;
					break;
				case 8: /* IAC WONT */
					OnWont(c);
					segmentStart = i + 1;
					segmentLength = 0;
					state = 1;
					break;
				case 3: /* Sub data */
					if (c == Iac)
					{
						state = 4;
					}
					else
					{
						segmentLength++;
					}
					break;
				case 4: /* Sub data IAC */
					if (c == Iac)
					{
						// Inside subnegotiation, a doubled IAC is likewise one 255 byte of the
						// payload.
						AppendPending(1);
						pending[pending.Length - 1] = Iac;
						segmentStart = i + 1;
						segmentLength = 0;
						state = 3;
					}
					else if (c == SubEnd)
					{
						// IAC SE ends the block, and the payload collected since SB goes to
						// OnBytesReceived rather than OnBlockReceived.
						AppendPending(0);
						if (pending != null)
						{
							OnBytesReceived(pending);
							pending = null;
						}
						segmentStart = i + 1;
						segmentLength = 0;
						state = 1;
					}
					else
					{
						// Any other byte after IAC in subnegotiation reports error 4001 and stops
						// processing the rest of this chunk.
						NotifyError(new CoreException(4001));
						return;
					}
					break;
				default:
					break;
				}
			}
			// Delivers any plain data left at the end of the chunk.
			FlushPending();
		}

		public virtual void OnCodeReceived(int type)
		{
			// The virtual On* handlers forward to the listener when there is one; subclasses can
			// override them to handle the events themselves.
			if (listener != null)
			{
				listener.OnCommand(type);
			}
		}

		public override void NotifyConnectResult(CoreException e)
		{
			if (listener != null)
			{
				if (e != null)
				{
					listener.OnConnected(e.GetCode(), e.GetDescription());
				}
				else
				{
					listener.OnConnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public virtual void OnBlockReceived(byte[] data)
		{
			if (listener != null)
			{
				listener.OnDataIn(data);
			}
		}

		public override void NotifyDisconnect(CoreException e)
		{
			if (listener != null)
			{
				if (e != null)
				{
					listener.OnDisconnected(e.GetCode(), e.GetDescription());
				}
				else
				{
					listener.OnDisconnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public virtual void OnDo(int iCommand)
		{
			if (listener != null)
			{
				listener.OnDo(iCommand);
			}
		}

		public virtual void OnDont(int iCommand)
		{
			if (listener != null)
			{
				listener.OnDont(iCommand);
			}
		}

		public override void NotifyError(CoreException e)
		{
			if (listener != null)
			{
				listener.OnError(e.GetCode(), e.GetDescription());
			}
		}

		public override void NotifyConnected()
		{
			// The base handling runs before the listener is told it can send.
			base.NotifyConnected();
			if (listener != null)
			{
				listener.OnReadyToSend();
			}
		}

		public virtual void OnBytesReceived(byte[] data)
		{
			if (listener != null)
			{
				listener.OnSubOption(data);
			}
		}

		public virtual void OnWill(int refnum)
		{
			if (listener != null)
			{
				listener.OnWill(refnum);
			}
		}

		public virtual void OnWont(int refnum)
		{
			if (listener != null)
			{
				listener.OnWont(refnum);
			}
		}

		/// <summary>
		/// Byte values of the IAC command set used both by the NotifyData parser and by the Send
		/// methods.
		/// </summary>
		private static byte Iac = 255;
		private static byte Do = 253;
		private static byte Dont = 254;
		private static byte Will = 251;
		private static byte Wont = 252;
		private static byte SubBegin = 250;
		private static byte SubEnd = 240;
	}
}

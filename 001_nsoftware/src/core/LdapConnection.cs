/*
 * Runs LDAP operations over a connection. Setters fill request fields and a table of attribute
 * slots, and each public operation method calls RunOperation with an action number. RunOperation
 * binds first if needed, builds the request in SendRequest and sends it as BER; only one operation
 * may run at a time, guarded by activeOperation under LockObject. Replies arrive through
 * NotifyData, which splits buffered bytes into messages, stores the result code, matched DN and
 * diagnostic text, refills the attribute slots for each search entry and raises events on
 * Listener. The slots are shared both ways: outgoing Add, Modify, Compare and Search read them,
 * and incoming entries overwrite them.
 */
#region Using directives

using System;
using nsoftware.core.Interop;

#endregion

namespace nsoftware.core
{
	internal class LdapConnection : ConnectionBase
	{
		internal const int DefaultPort = 389;
		internal const int DefaultSslPort = 636;
		internal const int MAX_LDAP_REQUESTS = 512;

		private int protocolVersion = 2;
		/// <summary>
		/// Action number of the running operation, or 0 when none. RunOperation rejects a new call
		/// with 334 while it is nonzero and resets it to 0 when it finishes, whether the call
		/// succeeds or fails.
		/// </summary>
		private int activeOperation = 0;
		/// <summary>
		/// Message ID that an Abandon request names. It is separate from nextMessageId, which
		/// numbers outgoing requests.
		/// </summary>
		private int messageId = 0;
		private int nextMessageId = 1;
		/// <summary>
		/// The next three arrays run in parallel and are indexed by slot. A slot with a name starts
		/// an attribute, and following slots with an empty name hold further values of it; this
		/// layout is used both when requests are built and when entries are parsed. Only slots
		/// below attributeCount are visible through the getters.
		/// </summary>
		private int attributeCount = 0;
		private int[] attributeFlags = new int[MAX_LDAP_REQUESTS];
		private StringValue[] attributeNames = new StringValue[MAX_LDAP_REQUESTS];
		private byte[][] attributeValues = new byte[MAX_LDAP_REQUESTS][];
		private StringValue baseDn = StringValue.FromText("");
		private bool deleteOldRdn = true;
		private StringValue newRdn = StringValue.FromText("");
		private StringValue bindPassword = StringValue.FromText("");
		private int resultCode = 0;
		private StringValue diagnosticMessage = StringValue.FromText("");
		private StringValue matchedDn = StringValue.FromText("");
		private int derefAliases = 0;
		private StringValue searchFilter = StringValue.FromText("");
		private bool returnValues = true;
		private int searchScope = 2;
		private int sizeLimit = 0;
		private int timeLimit = 0;
		/// <summary>
		/// Holds received bytes until a whole BER message is available; NotifyData appends to it
		/// and consumes from it.
		/// </summary>
		private BerBuffer responseBuffer = new BerBuffer(ComponentBase.EmptyBytes);

		/// <summary>
		/// Fills every slot with empty values so the getters never hand out null. The port is
		/// DefaultSslPort when owner is a MessageSource and DefaultPort otherwise; a failure to set
		/// it is ignored.
		/// </summary>
		public LdapConnection(object owner, object target)
			: base(owner, target)
		{
			if (owner is ILdapEvents) Listener = (ILdapEvents)owner;
			for (int i = 0; i < MAX_LDAP_REQUESTS; ++i)
			{
				attributeNames[i] = ComponentBase.EmptyBuffer;
				attributeValues[i] = ComponentBase.EmptyBytes;
			}
			try
			{
				SetDestinationPort(owner is MessageSource ? DefaultSslPort : DefaultPort);
			}
			catch (CoreException)
			{
			}
		}

		public void Abandon()
		{ RunOperation(9); }

		public void Add()
		{ RunOperation(6); }

		public void Bind()
		{ RunOperation(1); }

		public void Compare()
		{ RunOperation(8); }

		public void Delete()
		{ RunOperation(7); }

		public void Modify()
		{ RunOperation(4); }

		public void ModifyDn()
		{ RunOperation(5); }

		public void Search()
		{ RunOperation(3); }

		public void Unbind()
		{ RunOperation(2); }

		public int GetProtocolVersion()
		{
			return protocolVersion;
		}

		public void SetProtocolVersion(int value)
		{ protocolVersion = value; }

		public int GetAbandonMessageId()
		{
			return messageId;
		}

		public void SetAbandonMessageId(int value)
		{ messageId = value; }

		/// <summary>
		/// Turning data acceptance on calls NotifyData with no new bytes, so messages left in
		/// responseBuffer while acceptance was off are handled at once.
		/// </summary>
		public new void SetAcceptData(bool value)
		{
			base.SetAcceptData(value);
			if (GetAcceptData())
			{ NotifyData(ComponentBase.EmptyBytes, false); }
		}

		/// <summary>
		/// Runs the receive loop on the calling thread and clears the worker afterwards, even when
		/// the loop throws.
		/// </summary>
		private void RunMessageLoop()
		{
			try
			{
				RunReceiveLoop();
			}
			finally
			{
				SetWorker(null);
			}
		}

		public int GetActiveOperation()
		{
			return activeOperation;
		}

		/// <summary>
		/// Action 0 cancels the current operation instead of starting one. Errors are collected in
		/// PendingError and rethrown only after activeOperation is back to 0, so a failed call does
		/// not block the next one. After code 201 a new StartConnection is tried before the
		/// rethrow, and that attempt's own errors are ignored.
		/// </summary>
		public void RunOperation(int action)
		{
			if (action == 0)
			{ CancelOperation(); return; }

			// Locks go through ThreadLockHelper (here and below), so the connect and close waits
			// can yield them to the socket's callbacks.
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (activeOperation != 0)
				{ throw new CoreException(334); }

				ResetTicks();

				// make sure we are connected
				if (!IsConnected() && action != 1 && action != 2)
				{ RunOperation(1); }

				// Set only after the optional nested Bind has returned, because that nested call
				// must pass the activeOperation check and clears the field itself when it
				// finishes.
				activeOperation = action;
			}
			finally
			{ ThreadLockHelper.ReleaseLock(LockObject); }
			// Cleared so that values from the previous reply are not read as results of this
			// operation.
			matchedDn = StringValue.FromText("");
			diagnosticMessage = StringValue.FromText("");
			resultCode = 0;

			try
			{
				bool keepAlive;
				switch (action)
				{
					case 1:
						ThreadLockHelper.AcquireLock(LockObject);
						try
						{
							if (!IsConnected())
							{
								// Saved before the message loop and restored after it, so the
								// caller's setting holds afterwards; restoring true also replays
								// buffered data through NotifyData.
								keepAlive = GetAcceptData();
								RunMessageLoop();
								SetAcceptData(keepAlive);
							}
							SendRequest(action);
						}
						finally
						{ ThreadLockHelper.ReleaseLock(LockObject); }
						break;

					case 2:
						ThreadLockHelper.AcquireLock(LockObject);
						try
						{
							// Unbind is sent only on a live connection, and the connection is
							// closed right after it; when already disconnected, nothing happens.
							if (IsConnected())
							{
								SendRequest(action);
								OpenOrClose(false);
							}
						}
						finally
						{ ThreadLockHelper.ReleaseLock(LockObject); }
						break;

					case 4:
					case 5:
					case 6:
					case 7:
					case 8:
					case 9:
					case 3:
						{
							SendRequest(action);
							break;
						}

					default:
						{
							throw new CoreException(333);
						}
				}
			}
			catch (CoreException e)
			{
				// Only the first error is kept; a later one from the same call is dropped.
				if (PendingError == null)
				{ PendingError = e; }
			}
			finally
			{
				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					activeOperation = 0;
					if (PendingError != null)// rethrow any errors after resetting the state to nothing
					{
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
				{ ThreadLockHelper.ReleaseLock(LockObject); }
			}
		}

		/// <summary>
		/// Wraps one operation in a message sequence of a message ID and the operation, then sends
		/// it. nextMessageId is post-incremented, so with the default the first request carries 1
		/// and the next one 2.
		/// </summary>
		private void SendRequest(int action)
		{
			BerBuffer message = new BerBuffer();
			BerBuffer operation = new BerBuffer();
			BerBuffer list = new BerBuffer();
			message.WriteInteger(nextMessageId++);

			switch (action)
			{
				case 1:
					{
						operation.WriteInteger(protocolVersion);
						operation.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(baseDn));
						// Bind uses baseDn as the name, and the password as the tagged credential.
						operation.WriteTaggedBytes(MimeHeaderCodec.ToUtf8Bytes(bindPassword), 128); // ctx
						operation.WriteConstructedTagged(96);
						break;
					}

				case 2:
					{
						// UnbindRequest is [APPLICATION 2] NULL (66 = 0x42).
						operation.WriteEmptyTagged(66);
						break;
					}

				case 3:
					{
						operation.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(baseDn));
						operation.WriteEnumerated(searchScope);
						operation.WriteEnumerated(derefAliases);
						operation.WriteInteger(sizeLimit);
						operation.WriteInteger(timeLimit);
						// The flag sent is the inverse of returnValues. Setting returnValues to
						// false asks for attribute names only, which ParseAttributes handles as an
						// empty value set.
						operation.WriteBool(!returnValues);
						byte[] filterBytes = MimeHeaderCodec.ToUtf8Bytes(searchFilter);
						// The parser requires an opening parenthesis, which SetSearchFilter adds.
						// An empty filter fails here with 335, because the parser reads past the
						// end.
						FilterParser parser = new FilterParser(filterBytes, 0);
						operation.WriteRaw(parser.GetParsedNode().GetEncoded());
						// Only the names of the first attributeCount slots are listed; Search
						// ignores their values.
						for (int i = 0; i < attributeCount; ++i)
						{ list.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(attributeNames[i])); }
						list.WriteSequence();
						operation.WriteRaw(list.GetEncoded());
						operation.WriteConstructedTagged(99);
						break;
					}

				case 4:
					{
						operation.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(baseDn));
						// Modify passes true, so each attribute is wrapped together with its
						// slot's mod-op flag; Add passes false.
						operation.WriteRaw(BuildAttributeList(true).GetEncoded());
						operation.WriteConstructedTagged(102);
						break;
					}

				case 5:
					{
						operation.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(baseDn));
						operation.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(newRdn));
						operation.WriteBool(deleteOldRdn);
						operation.WriteConstructedTagged(108);
						break;
					}

				case 6:
					{
						operation.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(baseDn));
						operation.WriteRaw(BuildAttributeList(false).GetEncoded());
						operation.WriteConstructedTagged(104);
						break;
					}

				case 7:
					{
						// Delete sends the DN itself as a primitive tagged value, with no inner
						// sequence.
						operation.WriteTaggedBytes(MimeHeaderCodec.ToUtf8Bytes(baseDn), 74);
						break;
					}

				case 8:
					{
						// Compare reads only slot 0: its name and value form the assertion, and
						// any other slots are ignored.
						list.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(attributeNames[0]));
						list.WriteOctetString(attributeValues[0]);
						list.WriteSequence();
						operation.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(baseDn));
						operation.WriteRaw(list.GetEncoded());
						operation.WriteConstructedTagged(110);
						break;
					}

				case 9:
					{
						// Abandon sends the ID set through SetAbandonMessageId, not a newly
						// numbered one.
						operation.WriteIntegerTagged(messageId, 80);
						break;
					}
			}
			message.WriteRaw(operation.GetEncoded());
			message.WriteSequence();
			base.SendData(message.GetEncoded());
		}

		/// <summary>
		/// Groups slots into attributes. A slot with a non-empty name closes the previous group and
		/// opens a new one, while slots with an empty name only add values. The loop runs one past
		/// attributeCount to flush the last group. Slots ("mail", a), ("", b), ("cn", c) give two
		/// entries: mail with set {a, b} and cn with set {c}. With includeScope, each entry is
		/// wrapped with the flag of its first slot. With no slots, the result is an empty sequence.
		/// </summary>
		private BerBuffer BuildAttributeList(bool includeScope)
		{
			BerBuffer result = new BerBuffer();
			BerBuffer filter = null;
			BerBuffer thisOne;
			BerBuffer attrSeq = null;
			// -1 means no flag, so groups are written without the enumerated wrapper.
			int scope = -1;

			for (int i = 0; i <= attributeCount; ++i)
			{
				if (i == attributeCount || attributeNames[i].Length() > 0)
				{
					if (attrSeq != null)
					{
						attrSeq.WriteSet();
						filter.WriteRaw(attrSeq.GetEncoded());
						filter.WriteSequence();
						if (scope != -1)
						{
							thisOne = new BerBuffer();
							thisOne.WriteEnumerated(scope);
							thisOne.WriteRaw(filter.GetEncoded());
							thisOne.WriteSequence();
							result.WriteRaw(thisOne.GetEncoded());
						}
						else
						{ result.WriteRaw(filter.GetEncoded()); }
					}
					filter = new BerBuffer();
					attrSeq = new BerBuffer();
					if (i < attributeCount)
					{
						filter.WriteOctetString(MimeHeaderCodec.ToUtf8Bytes(attributeNames[i]));
						scope = includeScope ? attributeFlags[i] : -1;
					}
				}
				if (i < attributeCount)
				{
					attrSeq.WriteOctetString(attributeValues[i]);
				}
			}
			result.WriteSequence();
			return result;
		}

		/// <summary>
		/// Rebuilds the slots from an entry's attribute list, in the same layout BuildAttributeList
		/// reads. The first value of each attribute goes into a slot with its name, and further
		/// values into following slots with empty names. Code 447 from a read marks the end of a
		/// list, and other codes propagate. Once MAX_LDAP_REQUESTS slots are filled, the rest of
		/// the entry is not read; slots past the new count keep old contents but stay hidden from
		/// the getters.
		/// </summary>
		private void ParseAttributes(BerBuffer seq)
		{
			attributeCount = 0;
			int i = 0;
			while (attributeCount < MAX_LDAP_REQUESTS)
			{
				try
				{
					seq.ReadTagged(i++);
				}
				catch (CoreException e)
				{
					if (e.GetCode() == 447)
					{ break; }
					throw e;
				}
				BerBuffer attribute = seq.contentBuffer;
				attribute.ReadValueBytes(0);
				attributeNames[attributeCount] = MimeHeaderCodec.ToUtf8String(attribute.valueBytes);
				attribute.ReadTagged(1);
				BerBuffer values = attribute.contentBuffer;
				// A types-only answer sends each attribute with an empty value set.
				try
				{
					values.ReadValueBytes(0);
				}
				catch (CoreException e)
				{
					if (e.GetCode() != 447)
					{ throw e; }
					// An empty value set still gives the attribute one slot, holding empty bytes.
					values.valueBytes = ComponentBase.EmptyBytes;
				}
				attributeValues[attributeCount++] = values.valueBytes;
				int j = 1;
				while (attributeCount < MAX_LDAP_REQUESTS)
				{
					try
					{
						values.ReadValueBytes(j++);
						attributeNames[attributeCount] = ComponentBase.EmptyBuffer;
						attributeValues[attributeCount++] = values.valueBytes;
					}
					catch (CoreException e)
					{
						if (e.GetCode() == 447)
						{ break; }
						throw e;
					}
				}
			}
		}

		public int GetAttributeCount()
		{
			return attributeCount;
		}

		/// <summary>
		/// Counts above MAX_LDAP_REQUESTS throw 332. Slots from the new count upward are reset, so
		/// raising the count later exposes empty slots rather than old data.
		/// </summary>
		public void SetAttributeCount(int value)
		{
			if (value > MAX_LDAP_REQUESTS)
			{
				throw new CoreException(332);
			}
			attributeCount = value;
			for (int i = value; i < MAX_LDAP_REQUESTS; ++i)
			{
				attributeFlags[i] = 0;
				attributeNames[i] = ComponentBase.EmptyBuffer;
				attributeValues[i] = ComponentBase.EmptyBytes;
			}
		}

		/// <summary>
		/// Getters return empty defaults for an index at or beyond attributeCount, while setters
		/// throw 7301 for it.
		/// </summary>
		private bool HasAttributeIndex(int index)
		{
			return index < attributeCount;
		}

		private void CheckAttributeIndex(int index)
		{
			if (index >= attributeCount)
			{ throw new CoreException(7301); }
		}

		public int GetAttributeModOp(int index)
		{
			return HasAttributeIndex(index) ? attributeFlags[index] : 0;
		}

		public void SetAttributeModOp(int index, int value)
		{
			CheckAttributeIndex(index);
			attributeFlags[index] = value;
		}

		public StringValue GetAttributeName(int index)
		{
			return HasAttributeIndex(index) ? attributeNames[index] : ComponentBase.EmptyBuffer;
		}

		public void SetAttributeName(int index, StringValue value)
		{
			CheckAttributeIndex(index);
			attributeNames[index] = value != null ? value : ComponentBase.EmptyBuffer;
		}

		public byte[] GetAttributeValue(int index)
		{
			return HasAttributeIndex(index) ? attributeValues[index] : ComponentBase.EmptyBytes;
		}

		/// <summary>
		/// Stores a copy, so later changes to the caller's array do not alter the slot; null stores
		/// empty bytes.
		/// </summary>
		public void SetAttributeValue(int index, byte[] value)
		{
			CheckAttributeIndex(index);
			if (value != null)
			{
				attributeValues[index] = new byte[value.Length];
				Array.Copy(value, 0, attributeValues[index], 0, value.Length);
			}
			else
			{ attributeValues[index] = ComponentBase.EmptyBytes; }
		}

		/// <summary>
		/// Copies count bytes, starting at offset, into a new array owned by the slot.
		/// </summary>
		public void SetAttributeValueRange(int index, byte[] data, int offset, int count)
		{
			CheckAttributeIndex(index);
			if (data != null)
			{
				attributeValues[index] = new byte[count];
				Array.Copy(data, offset, attributeValues[index], 0, count);
			}
			else
			{ attributeValues[index] = ComponentBase.EmptyBytes; }
		}

		public StringValue GetBaseDn()
		{
			return baseDn;
		}

		public void SetBaseDn(StringValue value)
		{ baseDn = value != null ? value : ComponentBase.EmptyBuffer; }

		public bool GetDeleteOldRdn()
		{
			return deleteOldRdn;
		}

		public void SetDeleteOldRdn(bool value)
		{ deleteOldRdn = value; }

		public int GetNextMessageId()
		{
			return nextMessageId;
		}

		public void SetNextMessageId(int value)
		{ nextMessageId = value; }

		public StringValue GetNewRdn()
		{
			return newRdn;
		}

		public void SetNewRdn(StringValue value)
		{ newRdn = value != null ? value : ComponentBase.EmptyBuffer; }

		public StringValue GetPassword()
		{
			return bindPassword;
		}

		public void SetPassword(StringValue value)
		{ bindPassword = value != null ? value : ComponentBase.EmptyBuffer; }

		public int GetResultCode()
		{
			return resultCode;
		}

		public StringValue GetDiagnosticMessage()
		{
			return diagnosticMessage;
		}

		public StringValue GetMatchedDn()
		{
			return matchedDn;
		}

		public int GetDerefAliases()
		{
			return derefAliases;
		}

		public void SetDerefAliases(int value)
		{ derefAliases = value; }

		public StringValue GetSearchFilter()
		{
			return searchFilter;
		}

		/// <summary>
		/// Adds enclosing parentheses unless the text already starts with "(" and ends with ")",
		/// since FilterParser requires them: "cn=x" becomes "(cn=x)". Null becomes empty.
		/// </summary>
		public void SetSearchFilter(StringValue value)
		{
			if (value == null) { value = ComponentBase.EmptyBuffer; }
			else if (!(value.StartsWithText("(") && value.EndsWithText(")"))) { value = StringValue.Concat(StringValue.Concat(StringValue.FromText("("), value), StringValue.FromText(")")); }
			searchFilter = value;
		}

		public bool GetReturnValues()
		{
			return returnValues;
		}

		public void SetReturnValues(bool value)
		{ returnValues = value; }

		public int GetSearchScope()
		{
			return searchScope;
		}

		public void SetSearchScope(int value)
		{ searchScope = value; }

		public int GetSizeLimit()
		{
			return sizeLimit;
		}

		public void SetSizeLimit(int value)
		{ sizeLimit = value; }

		public int GetTimeLimit()
		{
			return timeLimit;
		}

		public void SetTimeLimit(int value)
		{ timeLimit = value; }

		public StringValue GetServerName()
		{
			return GetDestinationHost();
		}

		public void SetServerName(StringValue value)
		{ SetDestinationHost(value); }

		public int GetServerPort()
		{
			return GetDestinationPort();
		}

		public void SetServerPort(int value)
		{ SetDestinationPort(value); }

		/// <summary>
		/// Fallback text for a result code, used when the server's diagnostic message is empty;
		/// codes not listed give an empty string.
		/// </summary>
		internal static StringValue GetResultText(int index)
		{
			StringValue result;
			switch (index)
			{
				case 0:
					{
						result = StringValue.FromText("[ok]");
						break;
					}

				case 1:
					{
						result = StringValue.FromText("[operations error]");
						break;
					}

				case 2:
					{
						result = StringValue.FromText("[protocol error]");
						break;
					}

				case 3:
					{
						result = StringValue.FromText("[time limit exceeded]");
						break;
					}

				case 4:
					{
						result = StringValue.FromText("[size limit exceeded]");
						break;
					}

				case 5:
					{
						result = StringValue.FromText("[false]");
						break;
					}

				case 6:
					{
						result = StringValue.FromText("[true]");
						break;
					}

				case 7:
					{
						result = StringValue.FromText("[auth method not supported]");
						break;
					}

				case 8:
					{
						result = StringValue.FromText("[strong auth required]");
						break;
					}

				case 16:
					{
						result = StringValue.FromText("[no such attribute]");
						break;
					}

				case 17:
					{
						result = StringValue.FromText("[undefined attribute type]");
						break;
					}

				case 18:
					{
						result = StringValue.FromText("[inappropriate matching]");
						break;
					}

				case 19:
					{
						result = StringValue.FromText("[constraint violation]");
						break;
					}

				case 20:
					{
						result = StringValue.FromText("[attribute or value exists]");
						break;
					}

				case 21:
					{
						result = StringValue.FromText("[invalid attribute syntax]");
						break;
					}

				case 32:
					{
						result = StringValue.FromText("[no such object]");
						break;
					}

				case 33:
					{
						result = StringValue.FromText("[alias problem]");
						break;
					}

				case 34:
					{
						result = StringValue.FromText("[invalid dn syntax]");
						break;
					}

				case 35:
					{
						result = StringValue.FromText("[is leaf]");
						break;
					}

				case 36:
					{
						result = StringValue.FromText("[alias dereferencing problem]");
						break;
					}

				case 48:
					{
						result = StringValue.FromText("[inappropriate authentication]");
						break;
					}

				case 49:
					{
						result = StringValue.FromText("[invalid credentials]");
						break;
					}

				case 50:
					{
						result = StringValue.FromText("[insufficient access rights]");
						break;
					}

				case 51:
					{
						result = StringValue.FromText("[busy]");
						break;
					}

				case 52:
					{
						result = StringValue.FromText("[unavailable]");
						break;
					}

				case 53:
					{
						result = StringValue.FromText("[unwilling to perform]");
						break;
					}

				case 54:
					{
						result = StringValue.FromText("[loop detect]");
						break;
					}

				case 64:
					{
						result = StringValue.FromText("[naming violation]");
						break;
					}

				case 65:
					{
						result = StringValue.FromText("[object class violation]");
						break;
					}

				case 66:
					{
						result = StringValue.FromText("[not allowed on non leaf]");
						break;
					}

				case 67:
					{
						result = StringValue.FromText("[not allowed on rdn]");
						break;
					}

				case 68:
					{
						result = StringValue.FromText("[entry already exists]");
						break;
					}

				case 69:
					{
						result = StringValue.FromText("[object class mods prohibited]");
						break;
					}

				case 80:
					{
						result = StringValue.FromText("[other]");
						break;
					}

				default:
					{
						result = StringValue.FromText("");
						break;
					}
			}
			return result;
		}

		/// <summary>
		/// Appends the new bytes, then handles each complete message in the buffer in turn. Each
		/// message gives an ID and a tagged operation whose tag picks the branch. Result replies
		/// set resultCode, matchedDn and diagnosticMessage; search entries refill the attribute
		/// slots; search completion is read like a result but raises its own event. A CoreException
		/// stops the loop and is raised as an error event, after which consumed bytes are
		/// discarded.
		/// </summary>
		public override void NotifyData(byte[] data, bool lineComplete)
		{
			responseBuffer.AppendBytes(data);

			try
			{
				while (responseBuffer.IsComplete())
				{
					// While acceptance is off, the remaining messages stay in responseBuffer until
					// SetAcceptData turns it back on.
					if (!GetAcceptData())
					{
						return; // disconnected by client during event
					}
					BerBuffer message = responseBuffer.TryReadContainer();
					message.ReadInt32(0);
					int id = message.intValue;
					message.ReadTagged(1);
					BerBuffer arg = message.contentBuffer;
					int mode = message.tag;
					switch (mode)
					{
						case 97:
						case 103:
						case 105:
						case 107:
						case 109:
						case 111:
							{
								arg.ReadInt32(0);
								resultCode = arg.intValue;
								arg.ReadValueBytes(1);
								matchedDn = MimeHeaderCodec.ToUtf8String(arg.valueBytes);
								arg.ReadValueBytes(2);
								diagnosticMessage = MimeHeaderCodec.ToUtf8String(arg.valueBytes);
								// An empty diagnostic is replaced by GetResultText; for example,
								// code 49 gives "[invalid credentials]".
								if (diagnosticMessage.Length() == 0)
								{
									diagnosticMessage = GetResultText(resultCode);
								}
								NotifyResult(id, matchedDn, resultCode, diagnosticMessage);
								break;
							}

						case 100:
							{
								arg.ReadValueBytes(0);
								matchedDn = MimeHeaderCodec.ToUtf8String(arg.valueBytes);
								arg.ReadTagged(1);
								BerBuffer attributes = arg.contentBuffer;
								// The slots are overwritten by the next entry, so they hold this
								// entry's attributes only during OnSearchResult.
								ParseAttributes(attributes);
								NotifyEntry(id, matchedDn);
								break;
							}

						case 101:
							{
								arg.ReadInt32(0);
								resultCode = arg.intValue;
								arg.ReadValueBytes(1);
								matchedDn = MimeHeaderCodec.ToUtf8String(arg.valueBytes);
								arg.ReadValueBytes(2);
								diagnosticMessage = MimeHeaderCodec.ToUtf8String(arg.valueBytes);
								if (diagnosticMessage.Length() == 0)
								{
									diagnosticMessage = GetResultText(resultCode);
								}
								NotifySearchComplete(id, matchedDn, resultCode, diagnosticMessage);
								break;
							}

						default:
							{
								// An unknown tag sets resultCode to 336 and raises an error event,
								// but the loop goes on with the next message.
								resultCode = 336;
								diagnosticMessage = StringValue.FromText("unknown response type: " + mode + ".");
								NotifyError(new CoreException(336, diagnosticMessage));
								break;
							}
					}
				}
			}
			catch (CoreException e)
			{
				NotifyError(e);
			}
			responseBuffer.DiscardRead();
		}

		/// <summary>
		/// Each Notify method forwards to Listener only when one is set.
		/// </summary>
		public virtual void NotifyResult(int id, StringValue dn, int code, StringValue description)
		{ if (Listener != null) { Listener.OnResult(id, dn, code, description); } }

		public virtual void NotifyEntry(int id, StringValue dn)
		{ if (Listener != null) { Listener.OnSearchResult(id, dn); } }

		public virtual void NotifySearchComplete(int id, StringValue dn, int code, StringValue description)
		{ if (Listener != null) { Listener.OnSearchComplete(id, dn, code, description); } }

		public override void NotifyError(CoreException error)
		{
			if (Listener != null) Listener.OnError(error.GetCode(), error.GetDescription());
		}

		/// <summary>
		/// Set by the constructor when the owner implements ILdapEvents; otherwise events go
		/// nowhere unless it is assigned later.
		/// </summary>
		internal ILdapEvents Listener = null;
	}
}

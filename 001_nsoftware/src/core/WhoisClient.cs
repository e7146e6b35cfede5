/*
 * Looks up a domain over WHOIS on port 43 in two steps. If no referral server is set yet, it asks
 * the default server and reads lines until one carries a "whois server:" entry, and takes the host
 * named there. It then sends the bare domain to that referral server and collects every returned
 * line into response until the read ends with error 32000. A busy state guarded by LockObject
 * blocks a second query or a server change while one runs.
 */
using nsoftware.core;
using nsoftware.core.Interop;
using System;

namespace nsoftware.core
{
        internal class WhoisClient:ConnectionBase {
	private const int WhoisPort = 43;
	private const int StateIdle = 0;
	private const int StateBusy = 1;
	internal ClientHost owner;
	/// <summary>
	/// RunQuery sets StateBusy and restores StateIdle in its finally block; while busy, RunQuery
	/// and both server setters throw CoreException(531).
	/// </summary>
	private int state = StateIdle;
	/// <summary>
	/// While this is empty, RunQuery asks the default server first; once filled, later queries go
	/// straight to the stored host.
	/// </summary>
	private StringValue referralServer = StringValue.FromText("");
	private StringValue query = StringValue.FromText("");
	private StringValue server = StringValue.FromText("whois.internic.net");
	private ByteBuilder response = new ByteBuilder();
	
	public WhoisClient(object owner, object context):base(owner, context) {
		if (owner is ClientHost) {
			this.owner = (ClientHost)owner;
		}
		try {
			SetDestinationPort(WhoisPort);
			this.SetEol(ComponentBase.LfByte);
		}
		catch (CoreException) { }
	}
	
	public void Query(StringValue domain) {
		this.RunQuery(domain);
	}
	
	public StringValue GetQuery() {
		return this.query;
	}

	public void RunQuery(StringValue domain) {
		// A null domain does nothing, and an empty one cancels the running operation instead of
		// querying.
		if (domain == null) {
			return;
		}
		if (domain.Length() == 0) {
			this.CancelOperation();
		}
		else {
			ThreadLockHelper.AcquireLock(LockObject);
			try {
				if (state != StateIdle) {
					throw new CoreException(531);
				}
				this.ResetTicks();
				state = StateBusy;
				this.query = domain;
			}
			finally {
				ThreadLockHelper.ReleaseLock(LockObject);
			}
			try {
				if (this.referralServer.Length() == 0) {
					this.SetDestinationHost(this.server);
					((SocksClient)this).OpenOrClose(true);
					// The first request is prefixed with "domain ", while the second, to the
					// referral server, sends the bare domain.
					this.WriteBytes(MimeHeaderCodec.ToDefaultBytes(StringValue.Concat(StringValue.FromText("domain " ), domain)));
					this.WriteBytes(ComponentBase.CrLfPattern);
					// Loops until a line yields a referral. If reading fails first, the finally
					// block throws CoreException(125), which replaces the read's exception.
					while(this.referralServer.Length() == 0) {
						this.WaitForResponse();
						// The search runs on a lowercased copy, but the host is cut from the
						// original line. For "Whois Server: a.b", j skips the label and the space
						// to land on "a", and k scans to the line's end, giving "a.b".
						int j = receivedData.ToLowerCase().IndexOf("whois server:" );
						int k = 0;
						if (j != -1) {
							try {
								j += "whois server:" .Length;
								// Reading past the end throws; the exception is swallowed, leaving
								// j where it stopped.
								for (;(receivedData.CharAt(j) == ' ' || receivedData.CharAt(j) == '\t' );j++) {
								}
							}
							catch (System.Exception) { }
							try {
								k = j;
								// A host that runs to the end of the line ends this scan through
								// the swallowed out-of-range exception.
								for (;!(receivedData.CharAt(k) == ' ' || receivedData.CharAt(k) == '\t' );k++) {
								}
							}
							catch (System.Exception) { }
							this.referralServer = StringValue.FromText(receivedData.SubstringRange(j, k));
						}
					}
					ThreadLockHelper.AcquireLock(LockObject);
					// Calls StartConnection(false, 0) under the lock, the same call the cleanup
					// uses to end a connection, before switching to the referral host.
					try {
						((SocksClient)this).StartConnection(false, 0);
					}
					finally {
						ThreadLockHelper.ReleaseLock(LockObject);
					}
				}
				// The response is emptied only here, so a failure in the first step leaves the
				// previous query's response in place.
				this.response.Resize(0);
				this.SetDestinationHost(this.referralServer);
				((SocksClient)this).OpenOrClose(true);
				this.WriteBytes(MimeHeaderCodec.ToDefaultBytes(domain));
				this.WriteBytes(ComponentBase.CrLfPattern);
				try {
					for(;;) {
						this.WaitForResponse();
						// Each received line is appended with NewLine after it, so the response
						// keeps one line per received line.
						this.response.Append(StringValue.ToNativeString(receivedData)).Append(StringValue.ToNativeString(ComponentBase.NewLine));
					}
				}
				catch (CoreException ex) {
					// Error 32000 ends the read loop normally, and any other error propagates.
					if (ex.GetCode() != 32000) {
						throw ex;
					}
				}
			}
			finally {
				ThreadLockHelper.AcquireLock(LockObject);
				try {
					// Always returns to idle and ends the connection, ignoring any error from
					// ending it.
					state = StateIdle;
					try {
						((SocksClient)this).StartConnection(false, 0);
					}
					catch (CoreException) { }
				}
				finally {
					ThreadLockHelper.ReleaseLock(LockObject);
				}
				// Checked after cleanup, so a query that never got a referral fails with
				// CoreException(125).
				if (this.referralServer.Length() == 0) {
					throw new CoreException(125);
				}
			}
		}
	}

	// Lines are split at LF; the CR of a CRLF line end is dropped with it.
	public override void NotifyData(byte[] data, bool lineComplete) {
		if (lineComplete && data.Length > 0 && data[data.Length - 1] == (byte)'\r') {
			System.Array.Resize(ref data, data.Length - 1);
		}
		base.NotifyData(data, lineComplete);
	}

	public override void NotifyError(CoreException e) {
		// Only a ClientHost owner receives errors; otherwise they are dropped.
		if (this.owner != null) {
			this.owner.FireError(e.GetCode(), e.GetDescription());
		}
	}

	public StringValue GetResponse() {
		return this.response.ToByteString();
	}

	public StringValue GetReferralServer() {
		return this.referralServer;
	}

	public void SetReferralServer(StringValue value) {
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			if (state != StateIdle) {
				throw new CoreException(531);
			}
			// A null value is replaced by ComponentBase.EmptyBuffer.
			this.referralServer = value != null ? value : ComponentBase.EmptyBuffer;
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}

	public StringValue GetDefaultServer() {
		return this.server;
	}

	public void SetDefaultServer(StringValue value) {
		ThreadLockHelper.AcquireLock(LockObject);
		try {
			if (state != StateIdle) {
				throw new CoreException(531);
			}
			// Sets the host asked in the first step, which is only used while the referral server
			// is empty.
			this.server = value != null ? value : ComponentBase.EmptyBuffer;
		}
		finally {
			ThreadLockHelper.ReleaseLock(LockObject);
		}
	}
	
}
}

using System;
using System.Collections;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	/// <summary>
	/// Route tracer over the raw ICMP socket: an echo request is sent with TTL 1, 2, ... up to
	/// MaxTtl; a Time Exceeded (type 11) quoting the request gives a hop, an echo reply (type 0)
	/// gives the last hop. Hops are numbered from 1, and the hop indexers take that number.
	/// </summary>
	internal class TraceRouteClient : DatagramSocket
	{
		internal TraceRouteClient(object owner, object context) : base(null, context)
		{
			if (owner is ITracerouteEvents)
			{
				events = (ITracerouteEvents) owner;
			}
			this.SetMessageType(8);
			this.SetTimeout(60);
		}
		private ITracerouteEvents events;
		private int maxTtl = 64;
		private int timeoutSeconds = 10;
		private bool resolveNames;
		private ArrayList hopHosts = new ArrayList();
		private ArrayList hopNames = new ArrayList();
		private ArrayList hopTimes = new ArrayList();
		private int pendingId;
		private int replyType;
		private int replyCode;
		private string replyAddress;
		private long sendTime;
		private int elapsedTime;

		internal int GetCurrentHop()
		{
			return hopHosts.Count;
		}
		internal string GetHopHost(int hop)
		{
			return (string) hopHosts[hop - 1];
		}
		internal string GetHopName(int hop)
		{
			return (string) hopNames[hop - 1];
		}
		internal int GetHopTime(int hop)
		{
			return (int) hopTimes[hop - 1];
		}
		internal int GetMaxTtl()
		{
			return maxTtl;
		}
		internal void SetMaxTtl(int value)
		{
			maxTtl = value;
		}
		internal int GetTimeoutSeconds()
		{
			return timeoutSeconds;
		}
		internal void SetTimeoutSeconds(int value)
		{
			timeoutSeconds = value;
		}
		internal bool IsResolveNames()
		{
			return resolveNames;
		}
		internal void SetResolveNames(bool value)
		{
			resolveNames = value;
		}

		internal void TraceHost(string host)
		{
			hopHosts.Clear();
			hopNames.Clear();
			hopTimes.Clear();
			this.SetOpen(false);
			if (host != null && host.Length > 0)
			{
				this.SetRemoteHost(host);
			}
			long traceStart = SystemHelper.CurrentTimeMillis();
			try
			{
				this.SetOpen(true);
				for (int ttl = 1; ttl <= maxTtl; ttl++)
				{
					this.SetTimeToLive(ttl);
					// The id goes in the echo's identifier and sequence fields, and is quoted back
					// at offset 28 of a Time Exceeded or Destination Unreachable.
					int id = (System.Environment.TickCount & 0x7FFFFF00) | (ttl & 0xFF);
					replyType = -1;
					replyAddress = "";
					sendTime = SystemHelper.CurrentTimeMillis();
					byte[] packet = new ByteBuilder().Append(System.BitConverter.GetBytes(id)).Append(new System.String('*', 60)).ToArray();
					ThreadLockHelper.AcquireLock(LockObject);
					try
					{
						pendingId = id;
						base.SendPacket(packet);
						while (pendingId == id)
						{
							// A hop that does not answer within timeoutSeconds is reported and the
							// trace goes on with the next TTL; Timeout bounds the whole trace.
							if (SystemHelper.CurrentTimeMillis() - sendTime >= timeoutSeconds * 1000L)
							{
								break;
							}
							this.ReportElapsedTime(traceStart);
						}
						pendingId = 0;
					}
					finally
					{
						ThreadLockHelper.ReleaseLock(LockObject);
					}
					if (replyType == -1)
					{
						if (events != null)
						{
							events.FireError(201, StringValue.FromText("Timeout waiting for hop " + ttl + "."));
						}
						continue;
					}
					if (replyType == 3)
					{
						throw new CoreException(16001, StringValue.FromText("Destination unreachable: " + replyCode + "."));
					}
					hopHosts.Add(replyAddress);
					hopNames.Add("");
					hopTimes.Add(elapsedTime);
					int hop = hopHosts.Count;
					if (events != null)
					{
						events.FireHop(hop, StringValue.FromText(replyAddress), elapsedTime);
					}
					if (resolveNames)
					{
						int status = 0;
						string name = "";
						try
						{
							name = System.Net.Dns.GetHostEntry(replyAddress).HostName;
						}
						catch (System.Exception e)
						{
							status = new CoreException(e).GetCode();
						}
						hopNames[hop - 1] = name;
						if (events != null)
						{
							events.FireHopResolved(hop, status, StringValue.FromText(name));
						}
					}
					if (replyType == 0)
					{
						break;
					}
				}
			}
			finally
			{
				this.SetOpen(false);
			}
		}

		public override void OnDataReceived(int messageType, int messageCode, byte[] data, bool truncated, string sourceAddress)
		{
			if (pendingId == 0)
			{
				return;
			}
			if (messageType == 0)
			{
				// Echo Reply
				if (data.Length < 4 || System.BitConverter.ToInt32(data, 0) != pendingId)
				{
					return;
				}
			}
			else if (messageType == 11 || messageType == 3)
			{
				// Time Exceeded or Destination Unreachable quoting the request
				if (data.Length < 32 || System.BitConverter.ToInt32(data, 28) != pendingId)
				{
					return;
				}
			}
			else
			{
				return;
			}
			replyType = messageType;
			replyCode = messageCode;
			replyAddress = sourceAddress;
			elapsedTime = (int) (SystemHelper.CurrentTimeMillis() - sendTime);
			pendingId = 0;
		}

		public override void OnError(CoreException error)
		{
			if (events != null && error != null)
			{
				events.FireError(error.GetCode(), StringValue.FromText(error.Message));
			}
		}

		public override void OnDisconnected()
		{
		}
	}
}

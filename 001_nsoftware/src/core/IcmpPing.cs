/*
 * Sends one ICMP echo request per SetRemoteHost or PingHost call and blocks until a matching Echo
 * Reply or Destination Unreachable arrives. The request carries Environment.TickCount as an id.
 * OnDataReceived matches incoming messages against pendingId, records the responder and elapsed
 * milliseconds, then zeroes pendingId to release the waiting sender. A matched unreachable code
 * becomes CoreException 16001 once the wait ends.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal class IcmpPing:DatagramSocket
	{
		internal IcmpPing(object owner, object context):base(null, context)
		{
			if (owner is IPingEvents)
			{
				events = (IPingEvents) owner;
			}
			// Defaults: a 64-byte packet size, no pending id, and no unreachable code (-1).
			// Message type 8 is ICMP Echo Request.
			packetSize = 64;
			pendingId = 0;
			responder = "";
			unreachableCode = - 1;
			this.SetPingMessageType(8);
			this.SetUseConnect(true);
			// Ping's documented default Timeout is 10 s; DatagramSocket starts at 1000.
			this.SetTimeout(10);
		}
		private long sendTime;
		private int packetSize;
		private int elapsedTime;
		private int unreachableCode;
		private long pendingId;
		private string responder;
		private IPingEvents events;
		internal void  SetRemoteHost(string host)
		{
			try
			{
				// Closes any socket left from an earlier ping; a null or empty host then returns
				// without sending anything.
				this.SetOpen(false);
				if (host == null || host.Length == 0)
				{
					return ;
				}
				elapsedTime = 0;
				unreachableCode = - 1;
				// The tick count is the id that replies must echo back; the payload is its bytes
				// followed by packetSize - 4 asterisks.
				long id = System.Environment.TickCount;
				sendTime = nsoftware.core.Interop.SystemHelper.CurrentTimeMillis();
				System.Byte[] packet = new nsoftware.core.Interop.ByteBuilder().Append(System.BitConverter.GetBytes(id)).Append(new System.String('*', packetSize - 4)).ToArray();
				pendingId = id;
				base.SetRemoteHost(host);
				this.SetOpen(true);
				base.SendPacket(packet);
				// OnDataReceived zeroes pendingId on a matching reply, which ends this loop; each
				// pass hands the send time to ReportElapsedTime.
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					// Hang on to send thread until reply is received
					while (pendingId == id)
					{
						this.ReportElapsedTime(sendTime);
					}
				}
				finally
				{
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
				}
				// Codes 0 to 12 are the standard ICMP unreachable codes. Any other code gets the
				// generic text, so 13 gives "Destination unreachable: 13.".
				if (unreachableCode != - 1)
				{
					// ICMP Destination Unreachable received
					System.String message;
					// Generate detailed error message for user
					switch (unreachableCode)
					{
					
						case 0:  message = "Network unreachable."; break;
					
						case 1:  message = "Host unreachable."; break;
					
						case 2:  message = "Protocol unreachable."; break;
					
						case 3:  message = "Port unreachable."; break;
					
						case 4:  message = "Fragmentation needed and DF is set."; break;
					
						case 5:  message = "Source route failed."; break;
					
						case 6:  message = "Destination network down."; break;
					
						case 7:  message = "Destination host unknown."; break;
					
						case 8:  message = "Source host isolated."; break;
					
						case 9:  message = "Communication with destination network administratively prohibited."; break;
					
						case 10:  message = "Communication with destination host administratively prohibited."; break;
					
						case 11:  message = "Network unreachable for this type of service."; break;
					
						case 12:  message = "Host unreachable for this type of service."; break;
					
						default:  message = "Destination unreachable: " + unreachableCode.ToString() + "."; break;
					
					}
					throw new CoreException(16001, nsoftware.core.Interop.StringValue.FromText(message));
				}
			}
			finally
			{
				// Runs on every exit, including the unreachable exception, so each ping leaves the
				// socket closed.
				this.SetOpen(false);
			}
		}
		internal int GetPacketSize()
		{
			return packetSize;
		}
		internal void  SetPacketSize(int value)
		{
			// Values below 8 are raised to 8, so 3 becomes 8.
			packetSize = (value < 8)?8:value;
		}
		internal void  SetPingMessageType(int value)
		{
			this.SetMessageType(value);
		}
		internal int GetPingMessageType()
		{
			return this.GetMessageType();
		}
		internal System.String GetResponder()
		{
			return responder;
		}
		internal int GetElapsedTime()
		{
			return elapsedTime;
		}
		internal void  PingHost(System.String host)
		{
			this.SetRemoteHost(host);
		}
		/// <summary>
		/// Type 0 is Echo Reply, whose first four data bytes must equal the id. Type 3 is
		/// Destination Unreachable, which quotes the original datagram, so the id is read at offset
		/// 28, past a 20-byte IP header and the 8-byte ICMP header. Any other type or id is
		/// ignored.
		/// </summary>
		public override void  OnDataReceived(int messageType, int messageCode, System.Byte[] data, bool truncated, System.String sourceAddress)
		{
			if (messageType == 0)
			{
				// Echo Response
				if (data.Length < 4 || System.BitConverter.ToInt32(data, 0) != pendingId)
				{
					return ;
				}
			}
			else if (messageType == 3)
			{
				// Destination Unreachable
				if (data.Length < 32 || System.BitConverter.ToInt32(data, 28) != pendingId)
				{
					return ;
				}
				unreachableCode = messageCode;
			}
			else
			{
				return ;
			}
			responder = sourceAddress;
			elapsedTime = (int) (nsoftware.core.Interop.SystemHelper.CurrentTimeMillis() - sendTime);
			pendingId = 0;
		}
		public override void  OnDisconnected()
		{
		}
		/// <summary>
		/// A null error is reported as code 0 with the text OK.
		/// </summary>
		public override void  OnError(CoreException error)
		{
			if (events != null)
			{
				if (error == null)
				{
					events.OnError(0, nsoftware.core.Interop.StringValue.FromText("OK"));
				}
				else
				{
					events.OnError(error.GetCode(), nsoftware.core.Interop.StringValue.FromText(error.Message));
				}
			}
		}
	}
}

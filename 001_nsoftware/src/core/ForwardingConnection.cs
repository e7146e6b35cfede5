/*
 * Passes each socket event of a buffered connection straight to the owning SocksClient, one client
 * method per callback, so the connection itself holds no handling logic.
 */
namespace nsoftware.core
{
	using System.Net.Sockets;

	internal class ForwardingConnection : BufferedSocket
	{
		public ForwardingConnection(SocksClient owner, Socket socket, object state)
			: base(socket, state)
		{
			client = owner;
		}

		public override void OnClosed(CoreException error)
		{
			client.HandleError(error);
		}

		public override void OnFailure(CoreException error)
		{
			client.HandleConnectedError(error);
		}

		public override void OnError(CoreException error)
		{
			client.HandleFailure(error);
		}

		public override void OnDataReceived(byte[] data, bool last)
		{
			client.ProcessData(data, last);
		}

		public override void OnConnected()
		{
			client.OnReady();
		}

		public override void OnDataBlock(int code, byte[] data)
		{
			client.OnDataReceived(code, data);
		}

		/// <summary>
		/// Set once by the constructor; every override calls into it.
		/// </summary>
		private SocksClient client;
	}
}

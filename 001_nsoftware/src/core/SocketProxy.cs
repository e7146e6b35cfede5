using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace nsoftware.core
{
	/// <summary>
	/// Holds the socket of a BufferedSocket. Its members are those of System.Net.Sockets.Socket;
	/// the state reads are methods, and the socket can be closed without blocking the caller.
	/// </summary>
	internal class SocketProxy
	{
		internal Socket innerSocket;

		internal SocketProxy(Socket socket)
		{
			innerSocket = socket;
		}

		internal bool Connected() { return innerSocket.Connected; }
		internal EndPoint RemoteEndPoint() { return innerSocket.RemoteEndPoint; }
		internal EndPoint LocalEndPoint() { return innerSocket.LocalEndPoint; }
		internal void Blocking(bool value) { innerSocket.Blocking = value; }
		internal void Bind(IPEndPoint local) { innerSocket.Bind(local); }
		internal void Shutdown(SocketShutdown how) { innerSocket.Shutdown(how); }
		internal bool Poll(int microSeconds, SelectMode mode) { return innerSocket.Poll(microSeconds, mode); }

		internal void SetSocketOption(SocketOptionLevel level, SocketOptionName name, int value)
		{
			innerSocket.SetSocketOption(level, name, value);
		}

		internal void SetSocketOption(SocketOptionLevel level, SocketOptionName name, LingerOption value)
		{
			innerSocket.SetSocketOption(level, name, value);
		}

		/// <summary>On/off options (a number, or a LingerOption) are read as a bool.</summary>
		internal object GetSocketOption(SocketOptionLevel level, SocketOptionName name)
		{
			object value = innerSocket.GetSocketOption(level, name);
			if (value is LingerOption) return ((LingerOption) value).Enabled;
			if (value is int) return (int) value != 0;
			return value;
		}

		internal IAsyncResult BeginConnect(IPEndPoint remote, AsyncCallback callback, SocketProxy state)
		{
			return innerSocket.BeginConnect(remote, callback, state);
		}

		internal void EndConnect(IAsyncResult result) { innerSocket.EndConnect(result); }

		internal IAsyncResult BeginReceive(byte[] buffer, int offset, int size, SocketFlags flags, AsyncCallback callback, SocketProxy state)
		{
			return innerSocket.BeginReceive(buffer, offset, size, flags, callback, state);
		}

		internal int EndReceive(IAsyncResult result) { return innerSocket.EndReceive(result); }

		internal IAsyncResult BeginSend(byte[] buffer, int offset, int size, SocketFlags flags, AsyncCallback callback, SocketProxy state)
		{
			return innerSocket.BeginSend(buffer, offset, size, flags, callback, state);
		}

		internal int EndSend(IAsyncResult result) { return innerSocket.EndSend(result); }

		internal int Send(byte[] buffer, int offset, int size, SocketFlags flags)
		{
			return innerSocket.Send(buffer, offset, size, flags);
		}

		/// <summary>Closes the socket on a worker thread, so a slow close does not hold the caller.</summary>
		internal void CloseInBackground()
		{
			Socket s = innerSocket;
			ThreadPool.QueueUserWorkItem(delegate { try { s.Close(); } catch (Exception) { } });
		}
	}
}

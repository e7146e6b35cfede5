using System.Net.Sockets;

namespace nsoftware.core
{
	//
	// A connection accepted by a ConnectionListener.
	//
	internal class ServerConnection : BufferedSocket
	{
		private ConnectionListener listener;
		private int index;
		
		/// <summary>
		/// The connection shares the listener's lock and Timeout, so its waits behave like the
		/// listener's.
		/// </summary>
		internal ServerConnection( int connectionIndex, Socket acceptedSocket, ConnectionListener owner ):base( acceptedSocket, owner.LockObject )
		{
			listener = owner;
			index = connectionIndex;
			SetTimeout( owner.Timeout );
		}

		public override void OnConnected () 
		{
			listener.NotifyConnectionAccepted (index);
		}

		public override void OnDataReceived( byte[] data, bool complete ) 
		{
			listener.OnConnectionData (index, data, complete);
		}

		/// <summary>
		/// This is called with null once an accepted connection is set up. An error frees the slot.
		/// If the listener has stopped, the connection is closed at once; otherwise it is counted
		/// and announced.
		/// </summary>
		public override void OnClosed( CoreException error ) 
		{
			if( error != null )
			{
				listener.connections[index] = null;
			}
			else if ( listener.IsListening() == false ) 
			{
				try 
				{
					listener.connections[index] = null;
					Activate( false, 0 );
				} 
				catch (CoreException) 
				{
					// we can't do anything at this point, so we will just go on our way
				}
			} 
			else 
			{
				if ( error == null ) 
				{
					listener.connectionIndex++;
				}

				listener.OnConnectionOpened (index, error);
			}

			nsoftware.core.Interop.ThreadLockHelper.Pause( listener.LockObject );
		}

		public override void OnError( CoreException error ) 
		{
			// The slot check makes a repeated OnError do nothing, so connectionIndex is
			// decremented only once.
			if( listener.connections[index] != null )
			{
				listener.connectionIndex--;
				listener.OnConnectionClosed (index, error);
				listener.connections[index] = null;

				nsoftware.core.Interop.ThreadLockHelper.Pause( listener.LockObject );
			}
		}

		public override void OnFailure( CoreException error ) 
		{
			listener.OnConnectionError (index, error);
		}
	}
}

using System;
using System.Net;
using System.Text;

namespace nsoftware.core 
{
	//
	// Asynchronous host name and address lookups.
	//
	internal class HostResolver : ComponentBase
	{
		#region Constants
		/// <summary>
		/// This is the upper bound on lookups in flight. Each lookup takes a slot in requestTypes,
		/// and the slot number is its request ID.
		/// </summary>
		private const int MaxRequests = 1000;
		#endregion

		#region Fields
		private const int HostLookup = 1;
		private const int AddressLookup = 2;
		protected object syncRoot;

		// pending dns lookup
		private int currentSlot = 0; //it is an index into requestTypes
		private int pendingCount = 0; //it shows how many DNS lookups are actually pending

		protected string hostName = ""; // host name
		protected string firstAddress = ""; // first address
		protected string allAddresses = ""; // further addresses

		private ConnectionListener2 listener = null;     // DNS Event
		private int[] requestTypes = new int[MaxRequests]; //lookup type per slot; 0 indicates the slot is empty
		private CoreException[] slotErrors = new CoreException[MaxRequests]; //error of the last lookup per slot
		private int[] slotSerials = new int[MaxRequests]; //serial number of the lookup that holds each slot
		private int lastSerial = 0;
		#endregion

		#region Ctor
		internal HostResolver(object owner, object lockObject)
		{
			if (owner is ConnectionListener2)
			{
				listener = (ConnectionListener2)owner;
			}

			syncRoot = lockObject;
		}
		#endregion

		#region internal Method Support

		internal string ResolveHostName(string host)
		{
			WaitForSlot(StartLookup(host, HostLookup));
			return hostName;
		}

		internal string ResolveAddresses(string host)
		{
			WaitForSlot(StartLookup(host, AddressLookup));
			return firstAddress;
		}

		// Waits until the lookup in this slot has completed, and throws its error if it failed.
		private void WaitForSlot(int slot)
		{
			while (requestTypes[slot] != 0)
			{
				System.Threading.Thread.Sleep(10);
			}
			if (slotErrors[slot] != null)
			{
				throw slotErrors[slot];
			}
		}

		#endregion

		internal void ProcessEvents()
		{
			System.Windows.Forms.Application.DoEvents();
		}

		#region private Methods

		private int StartLookup(string host, int lookupType)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
			try
			{
				// A full table is refused with 131. Otherwise a free slot exists, so the search
				// below always ends.
				if (pendingCount == MaxRequests)
				{
					throw new CoreException(131);
				}

				// Find the first open spot.
				int free = currentSlot;

				// The search runs forward from the last used slot, wrapping at MaxRequests.
				while (requestTypes[free] != 0)
				{
					free++;
					if (free == MaxRequests)
					{
						free = 0;
					}
				}

				currentSlot = free;
				requestTypes[currentSlot] = lookupType;
				slotErrors[currentSlot] = null;
				slotSerials[currentSlot] = ++lastSerial;
				pendingCount++;

				// The slot number, later reported as the request ID, and the lookup's serial
				// number are passed as the async state.
				int state = currentSlot;
				Dns.BeginResolve(host, new System.AsyncCallback(this.OnLookupCompleted), new int[] { state, lastSerial });
				return state;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
			}
		}



		private void OnLookupCompleted(System.IAsyncResult result)
		{
			// This is read without the lock. A slot cleared by TrimPending, or since taken by a
			// newer lookup, gives 0, matches no case, and this result is dropped.
			int[] request = (int[])result.AsyncState;
			int slot = request[0];
			int lookupType = (slotSerials[slot] == request[1]) ? requestTypes[slot] : 0;
			IPHostEntry entry;

			CoreException error = null;
			String all = "";		// further addresses
			String first = "";		// first address
			String name = "";		// host name

			switch (lookupType) 
			{
				case HostLookup:	// A host name lookup; on success fill in
							// the host name and first address
					try 
					{
						entry = Dns.EndResolve(result);
						name = entry.HostName;
						first = entry.AddressList.Length > 0 ? entry.AddressList[0].ToString() : "";
					} 
					catch (System.Exception e) 
					{ 
						error = new CoreException(e);
					}	

					nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
					try 
					{

						// Results go to shared fields, so each completion overwrites the one
						// before.
						hostName = name;
						firstAddress = first;

						// TrimPending may already have counted this request out.
						if (pendingCount > 0)
						{
							pendingCount--;
						}
						slotErrors[slot] = error;
						requestTypes[slot] = 0;

						// An error is reported twice: through OnLookupError, and again in the
						// result for this slot.
						if (error != null) 
						{
							// We need to fire the exception because the results lookup
							// will not necessarily happen.
							NotifyLookupError(error);
						}

						NotifyLookupResult(slot, error);
					}
					finally 
					{
						nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
					}

					break;
				case AddressLookup:	// Address lookup
				
					try 
					{
						entry = Dns.EndResolve(result);
						name = entry.HostName;
						IPAddress[] addrs = entry.AddressList;
						int numAddrs = addrs.Length;
						// allAddresses holds every address after the first, space-separated. For
						// addresses A, B and C, firstAddress is A and allAddresses is "B C".
						StringBuilder sb = new StringBuilder();

						// address list
						for (int i = 1; i < numAddrs; i++) 
						{
							sb.Append(addrs[i].ToString());
							if (i < numAddrs - 1)
							{
								sb.Append(" ");
							}
						}

						all = sb.ToString();
						first = numAddrs > 0 ? addrs[0].ToString() : "";
					} 
					catch (System.Exception e) 
					{ 
						error = new CoreException (e);
					}

					nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
					try 
					{

						hostName = name;
						firstAddress = first;
						allAddresses = all;

						if (pendingCount > 0)
						{
							pendingCount--;
						}
						slotErrors[slot] = error;
						requestTypes[slot] = 0;

						if (error != null) 
						{
							// We need to fire the exception because the results lookup
							// will not necessarily happen.
							NotifyLookupError(error);
						}

						NotifyLookupResult(slot, error);
					}
					finally 
					{
						nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
					}

					break;
			}
		}
		#endregion

		#region DNS Lookup

		internal void LookupHostName(string host)
		{
			StartLookup(host, HostLookup);
		}


		internal string GetFirstAddress()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
			try
			{
				return firstAddress;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
			}
		}


		#endregion

		internal string GetHostAliases()
		{
			return "";
		}

		// Address lookup
		internal void LookupAddresses(string host)
		{
			StartLookup(host, AddressLookup);
		}


		internal string GetHostName()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
			try 
			{
				return hostName;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
			}

		}


		//retrieve host name from socket layer
		internal string GetLocalMachineName()
		{
			try 
			{
				return Dns.GetHostName();
			} 
			catch (System.IO.IOException) 
			{
				return "";
			}

		}


		internal string GetAllAddresses()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
			try 
			{
				return allAddresses;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
			}

		}


		/// <summary>
		/// Cancels pending lookups until at most limit remain; a negative limit counts as 0. The
		/// scan starts after currentSlot, so the newest request is cleared last. Cleared lookups
		/// still finish, but their results are dropped.
		/// </summary>
		internal void TrimPending(int limit)
		{
			if (limit < 0)
			{
				limit = 0;
			}

			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
			try 
			{
				// Find the first non-searching spot.
				int position = currentSlot;

				while (pendingCount > limit) 
				{
					position++;
					if (position == MaxRequests)
					{
						position = 0;
					}

					if (requestTypes[position] != 0) 
					{
						// Clear this spot.

						requestTypes[position] = 0;

						if (pendingCount > 0)
						{
							pendingCount--;
						}
					}
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
			}
		}

		internal int GetPendingCount()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
			try 
			{
				return pendingCount;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
			}
		}

		// Return the last processed request ID.
		internal int GetRequestId()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(syncRoot);
			try 
			{
				return currentSlot;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(syncRoot);
			}
		}

		internal string GetServiceAliases()
		{
			return "";
		}

		internal string GetServiceName()
		{
			return "";
		}

		internal void SetServiceName(string value)
		{
			throw new CoreException(702);
		}

		internal int GetServicePort()
		{
			return 0;
		}

		internal void SetServicePort(int value)
		{
			throw new CoreException(702);
		}

		internal string GetServiceProtocol()
		{
			return "";
		}

		internal void SetServiceProtocol(string value)
		{
			throw new CoreException(702);
		}

	
		/// <summary>
		/// A success is reported with code 0 and the text OK.
		/// </summary>
		internal void NotifyLookupResult( int requestId, CoreException error ) 
		{
			if( listener != null )
			{
				if(error != null)
				{
					listener.OnLookupResult(requestId, error.GetCode(), error.GetDescription() );		
				}
				else
				{
					listener.OnLookupResult(requestId, 0, nsoftware.core.Interop.StringValue.FromText( "OK" ) );		
				}
			}
		}


		internal void NotifyLookupError( CoreException error )
		{
			if( listener != null )
			{
				if(error != null)
				{
					listener.OnLookupError(error.GetCode(), error.GetDescription() );		
				}
				else
				{
					listener.OnLookupError(0, nsoftware.core.Interop.StringValue.FromText( "OK" ) );		
				}
			}
		}



	}
}

/*
 * Wraps a caller's state object and two completion flags as an IAsyncResult. The flags are set
 * once through the chained constructors, and nothing here changes them later. AsyncWaitHandle
 * always returns null, so callers can poll IsCompleted but cannot block on a handle.
 */
using System;
using System.Threading;

namespace nsoftware.core
{
	internal partial class AsyncResult : System.IAsyncResult 
	{

		internal object UserState;

		internal bool CompletedSync;

		internal bool Completed;
		
		internal AsyncResult(object value)
		{
			this.UserState = value;
		}

		/// <summary>
		/// Each longer constructor chains to the shorter one, so UserState is assigned first and
		/// then each extra flag.
		/// </summary>
		internal AsyncResult(object value, bool synch) : this (value) 
		{
			this.CompletedSync = synch;
		}
		
		internal AsyncResult(object value, bool synch, bool done) : this (value, synch) 
		{
			this.Completed = done;
		}
	
		object System.IAsyncResult.AsyncState 
		{
			get 
			{ 
				return UserState; 
			}
		}
		
		bool System.IAsyncResult.CompletedSynchronously 
		{
			get 
			{ 
				return CompletedSync; 
			}
		}
		
		bool System.IAsyncResult.IsCompleted 
		{
			get 
			{ 
				return Completed; 
			}
		}
		
		System.Threading.WaitHandle System.IAsyncResult.AsyncWaitHandle
		{
			get
			{
				System.Threading.WaitHandle result = null;
				return result;
			}
		}
	}
}

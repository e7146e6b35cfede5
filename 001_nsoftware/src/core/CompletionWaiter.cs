/*
 * Invokes the stored callback at once with a completed AsyncResult for the socket, then blocks the
 * caller, polling every second, until Completed is set elsewhere.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal class CompletionWaiter
	{
		private System.AsyncCallback callback;
		private SocketProxy socket;
		internal bool Completed;

		internal CompletionWaiter(SocketProxy socket, System.AsyncCallback callback)
		{
			this.socket = socket;
			this.callback = callback;
		}
		internal void  WaitForCallback()
		{
			callback.Invoke(new AsyncResult(this.socket, true, true));
			while (!this.Completed)
			{
				System.Threading.Thread.Sleep(1000);
			}
		}
	}
}

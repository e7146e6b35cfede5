/*
 * Holds the state of a running operation: a lock object, a timeout, a worker thread, a pending
 * error and an optional wait listener. ReportProgress is the wait step: it rethrows any stored
 * error and rejects negative delays. It then pumps the Windows Forms message queue, notifies the
 * listener, yields the lock for at most 100 and checks the stored error again. DoEvents and
 * ReportElapsedTime both work by calling it.
 */
using System;
using System.Threading ;
using System.Windows.Forms;
using nsoftware.core.Interop;

namespace nsoftware.core {
	internal class OperationContext
		: ComponentBase
	{
		protected internal object LockObject;
		protected internal CoreException PendingError;
		private IWaitListener progressHandler;
		protected internal int Timeout;
		protected internal System.Threading.Thread Worker;
		
		internal OperationContext(Object value)
		{
			LockObject = value;
		}
		
		protected internal void SetWorker(System.Threading.Thread value)
		{
			this.Worker = value;
		}
		
		internal void SetProgressHandler(IWaitListener value)
		{
			this.progressHandler = value;
		}
		
		public virtual void SetTimeout(int value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				this.Timeout = value;
				nsoftware.core.Interop.ThreadLockHelper.Pause(LockObject);
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		


		
		public virtual int GetTimeout()
		{
			return this.Timeout;
		}



		public override void ResetState(bool d)
		{
		}
		
		public bool IsRunning()
		{
			return false;
		}
		
		public void DoEvents()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				// DoEvents always reports a fixed 50 while holding the lock, so that value reaches
				// the listener and YieldLock.
				this.ReportProgress(50);
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		
		/// <summary>
		/// Timeout is counted as seconds here. Start 10000 ms, Timeout 5, now 12000 gives 3000. A
		/// negative result throws from ReportProgress.
		/// </summary>
		internal void ReportElapsedTime(long value)
		{
			int delay = (int)((value) +this.Timeout*1000 - nsoftware.core.Interop.SystemHelper.CurrentTimeMillis());
			this.ReportProgress(delay);
		}
		
		internal virtual void ReportProgress(int value)
		{
			if (null != this.PendingError)
			{
				throw this.PendingError;
			}
			
		    if (value < 0)
                throw new CoreException(201);

			try
			{
				System.Windows.Forms.Application.DoEvents();
				
				if (null != this.progressHandler)
				{
					this.progressHandler.OnWait(value);
				}
				
				// Delays above 100 are capped, so a long remaining time is spent over repeated
				// calls, while 0 skips the yield.
				if (value > 0)
					nsoftware.core.Interop.ThreadLockHelper.YieldLock(LockObject, (value > 100) ?  100 : value);
			}
			catch (Exception)
			{
			}

			/* in case the throw came from the event handelers */
			if (null != this.PendingError)
			{
				throw this.PendingError;
			}
		}
	}
}

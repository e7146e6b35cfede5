namespace nsoftware.core.Interop {
using System;
using System.Threading;
using System.Collections;
internal class ThreadLockHelper{
	/// <summary>
	/// For each thread, maps every object it holds to its count of Monitor.Enter calls, so a yield
	/// can drop re-entrant locks completely.
	/// </summary>
	static Hashtable TL=Hashtable.Synchronized(new Hashtable());

	/// <summary>
	/// Exits each recorded monitor once per entry. The counts are left as they are so ReacquireAll
	/// can restore the same depth.
	/// </summary>
	static void ReleaseAll() {
		Hashtable H=(Hashtable)TL[Thread.CurrentThread];

		foreach(object o in H.Keys) {
			int k;
			for (k=(int)H[o];k>0;k--) {
				Monitor.Exit(o);
			}
		}
	}

	static void ReacquireAll() {
		Hashtable H=(Hashtable)TL[Thread.CurrentThread];

		foreach(object o in H.Keys) {
			int k;
			for (k=(int)H[o];k>0;k--) {
				Monitor.Enter(o);
			}
		}
	}

	static Hashtable GetLockTable(object o) {
		Thread T=Thread.CurrentThread;

		Hashtable H;

		if(!TL.ContainsKey(T)) {
			H=new Hashtable();

			TL.Add(T,H);
		} else {
			H=(Hashtable)TL[T];
		}

		if(!H.Contains(o)) {
			H.Add(o,0);
		}

		return H;
	}

	static internal void AcquireLock(object o) {
		Monitor.Enter(o);
		try {
			Hashtable H=GetLockTable(o);
			int k=(int)H[o];
			H[o]=k+1;
		} catch(Exception ex) {
			Monitor.Exit(o);
		}

	}

	static internal void ReleaseLock(object o) {
		try {
			Hashtable H=GetLockTable(o);
			int k=(int)H[o];
			H[o]=k-1;
			Monitor.Exit(o);
		} catch(Exception ex) {
			Monitor.Exit(o);
		}
	}

	/// <summary>
	/// Releases every lock this thread holds, not only o, and then re-enters each one to its former
	/// depth.
	/// </summary>
	static internal void YieldLock(object o, int k) {
		ReleaseAll();
		Thread.Sleep(50);
		ReacquireAll();
	}

	static internal void YieldLock(object o) {
		ReleaseAll();
		Thread.Sleep(50);
		ReacquireAll();
	}

	static internal void Pause(object o) {
		Thread.Sleep(0);
	}
}; //end of file
}

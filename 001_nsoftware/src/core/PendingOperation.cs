/*
 * Stores one deferred notification for a SocksClient. The Set methods record a state and its data,
 * and Dispatch later delivers a connect result or a disconnect to the owner, then returns to idle.
 */
namespace nsoftware.core
{
	using nsoftware.core.Interop;

	internal class PendingOperation
	{
		internal void SetSucceeded(CoreException exception)
		{
			state = StateConnectResult;
			error = exception;
		}

		internal void SetFailed(CoreException exception)
		{
			state = StateDisconnect;
			error = exception;
		}

		internal void SetParameters(object newTarget, StringValue newFirst, StringValue newSecond, StringValue newKey, bool[] newFlags)
		{
			state = StateParameters;
			target = newTarget;
			first = newFirst;
			second = newSecond;
			key = newKey;
			flags = newFlags;
		}

		internal void SetKey(StringValue newKey)
		{
			state = StateKey;
			key = newKey;
		}

		/// <summary>
		/// Key and parameter states are not delivered; for them, Dispatch only returns to idle.
		/// </summary>
		internal void Dispatch()
		{
			switch (state)
			{
				case StateConnectResult:
					owner.NotifyConnectResult(error);
					break;

				case StateDisconnect:
					owner.NotifyDisconnect(error);
					break;
			}
			state = 0;
		}

		internal bool IsIdle()
		{
			return state == 0;
		}

		private const int StateKey = 2;
		private const int StateParameters = 3;
		private const int StateConnectResult = 4;
		private const int StateDisconnect = 5;

		private SocksClient owner;

		internal PendingOperation(SocksClient owner)
		{
			this.owner = owner;
		}

		/// <summary>
		/// 0 means idle, which is also the value before any Set call.
		/// </summary>
		private int state;
		private CoreException error;
		private object target;
		private StringValue first;
		private StringValue second;
		private StringValue key;
		private bool[] flags;
	}
}

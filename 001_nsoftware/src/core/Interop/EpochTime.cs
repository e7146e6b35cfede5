namespace nsoftware.core.Interop {
using System;
using System.Net.Sockets;



internal class EpochTime {
	static long epochMillis;

	static EpochTime() {
		DateTime epoch = new DateTime(1970,1,1);
		DateTime origin = new DateTime(1,1,1);

		// 719,162 days, i.e. 62,135,596,800,000 ms from year 1 to 1970. No time zone adjustment is
		// made.
		epochMillis = (epoch-origin).Ticks/10000;
	}

	public static long FromTicks(long val) {
		return val/10000 - epochMillis;
	}

	/// <summary>
	/// Adds the 1970 offset back: 0 gives 621,355,968,000,000,000 ticks.
	/// </summary>
	public static long ToTicks(long val) {
		return (val + epochMillis) * 10000;
	}
}; // end of file
}

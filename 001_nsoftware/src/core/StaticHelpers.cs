/*
 * Holds a no-op Ignore method and two shared static counters.
 */
using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal class StaticHelpers {
		public static void Ignore(StringValue value) {
		}

		internal static int counter = 0;
		internal static long total = 0L;
	}
}

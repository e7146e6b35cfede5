using System;

namespace nsoftware.IPWorks {
	/// <summary>Progress information on output files being written.</summary>
	public class NetcodeProgressEventArgs : System.EventArgs {
		/// <summary>Percentage of output completed so far (based on ProgressStep).</summary>
		public int PercentDone { get { return _PercentDone; } }

		/// <summary>
		/// Set by Netcode just before OnProgress is raised.
		/// </summary>
		internal int _PercentDone;
	}
}

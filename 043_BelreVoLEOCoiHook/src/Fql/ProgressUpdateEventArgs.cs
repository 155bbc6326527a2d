using System;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// When progress is updated, pass this object to the listeners.
	/// </summary>
	public class ProgressUpdateEventArgs : EventArgs
	{
		/// <summary>
		/// Progress is a percentage from 0 to 100, as produced by PipeFqlProgress.
		/// </summary>
		public ProgressUpdateEventArgs(double progress)
		{
			Progress = progress;
		}

		public double Progress { get; private set; }
	}
}

/*
 * Base control that a region host loads and unloads by subscribing to `LoadToRegion` and
 * `UnloadFromRegion`.
 */
using System;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Lib.Controls
{
	public abstract class RegionManagerControlBase 
		: UserControl
		, IDisposable
	{
		public event EventHandler LoadToRegion;
		public event EventHandler UnloadFromRegion;

	    /// <summary>
	    /// Starts false. Only subclasses read or set it.
	    /// </summary>
	    protected bool _isStartupTimingNotified;

        protected RegionManagerControlBase() : base()
		{
		    _isStartupTimingNotified = false;
		}

		public virtual void Dispose() {}

		/// <summary>
		/// Raises the event only when a handler is attached.
		/// </summary>
		public void LoadControl()
		{
			if (LoadToRegion != null)
				LoadToRegion(this, EventArgs.Empty);
		}

		public void UnloadControl()
		{
			if (UnloadFromRegion != null)
				UnloadFromRegion(this, EventArgs.Empty);
		}
	}
}

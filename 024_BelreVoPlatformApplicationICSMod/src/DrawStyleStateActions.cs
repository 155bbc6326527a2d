using System;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Used when we have a failed operation on the draw style.
	/// </summary>
	internal sealed class FailedFetchDrawStyleStateAction : IDrawStyleStateAction
	{
		#region IDrawStyleState Members

		/// <summary>
		/// Enter the action.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance.</param>
		public void EnterDrawStyleState(IDrawStyleManager manager)
		{
            System.Diagnostics.Contracts.Contract.Requires(manager != null);
			// Marks that multi-dimensional data could not be fetched, so relative mode uses a line
			// until the flag is cleared.
			manager.FailBackToSingleDimension = true;
		}
		#endregion

        /// <summary>
        /// Provides a string explanation of what the action does.
        /// </summary>
        /// <returns>A string that ecplains what the action does.</returns>
        public override string ToString()
        {
            string retVal = "Failed To Fetch Data Draw Style State Action";
            System.Diagnostics.Contracts.Contract.Ensures(retVal != null);
            return retVal;
        }
	}

	/// <summary>
	/// Used when we have a successful operation on the draw style.
	/// </summary>
	internal sealed class FetchSuccessDrawStyleStateAction : IDrawStyleStateAction
	{
		#region IDrawStyleState Members

		/// <summary>
		/// Enter the action.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance.</param>
		public void EnterDrawStyleState(IDrawStyleManager manager)
		{
            System.Diagnostics.Contracts.Contract.Requires(manager != null);
			// Clears the failed flag; this has the same effect as the reset action.
			manager.FailBackToSingleDimension = false;
		}
		#endregion

        /// <summary>
        /// Provides a string explaination of what the action does.
        /// </summary>
        /// <returns>A debug string that explains what the action does.</returns>
        public override string ToString()
        {
            string retVal = "Fetch Success Draw Style State Action";
            System.Diagnostics.Contracts.Contract.Ensures(retVal != null);
            return retVal;
        }
	}

	/// <summary>
	/// Used when we have a draw style initialization.
	/// </summary>
	internal sealed class InitialDrawStyleStateAction : IDrawStyleStateAction
	{
		/// <summary>
		/// Contains the initial draw style.
		/// </summary>
		private readonly IcsDrawStyle _initialDrawStyle;

		/// <summary>
		/// Initializes a new instance of the <see cref="BelreVo.Platform.Application.ICS.Model.InitialDrawStyleStateAction"/> class with the specified <paramref name="initialDrawStyle"/>.
		/// </summary>
		/// <param name="initialDrawStyle">The initial draw style.</param>
		public InitialDrawStyleStateAction(IcsDrawStyle initialDrawStyle)
		{
			_initialDrawStyle = initialDrawStyle;
		}

		#region IDrawStyleState Members

		/// <summary>
		/// Enter the action and initialize.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance.</param>
		public void EnterDrawStyleState(IDrawStyleManager manager)
		{
            System.Diagnostics.Contracts.Contract.Requires(manager != null);
			// The absolute style is the given one, but index and relative always start as a plain
			// line.
			manager.SelectedAbsoluteDrawStyle = _initialDrawStyle;
			manager.SelectedIndexDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE);
			manager.SelectedRelativeDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE);
			manager.FailBackToSingleDimension = false;
			manager.SerializationMode = false;
			// Initialization always starts in absolute mode with serialization off, whatever the
			// state was before.
			manager.DataModeWrapper = new DrawStyles.DataModeWrapper(BelreVo.Platform.Application.ICS.General.DataMode.ABS_MODE);
		}
		#endregion

        /// <summary>
        /// Provides a string Explanation of what this action does.
        /// </summary>
        /// <returns>A string that provides an explanation of what this action does.</returns>
        public override string ToString()
        {
            string retVal = string.Format("Initial Draw Style State Action. Set draw style to {0} with failed state to FALSE", _initialDrawStyle);
            System.Diagnostics.Contracts.Contract.Ensures(retVal != null);
            return retVal;
        }
	}

	/// <summary>
	/// Used when we have a reset on the failed state, failing back into a single dimensional draw style.
	/// It does not change back to the relative dimension, only a 1D <see cref="IcsDrawStyle"/>.
	/// </summary>
	internal sealed class ResetFailedDrawStyleStateAction : IDrawStyleStateAction
	{
		#region IDrawStyleState Members

		/// <summary>
		/// Enter the action and reset the failed state.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance.</param>
		public void EnterDrawStyleState(IDrawStyleManager manager)
		{
            System.Diagnostics.Contracts.Contract.Requires(manager != null);
			// Only the flag is cleared; the selected relative style is left as it was.
			manager.FailBackToSingleDimension = false;
		}
		#endregion

        /// <summary>
        /// Provides a debug explanation of what the action does.
        /// </summary>
        /// <returns>A debug string indicating what the action does.</returns>
        public override string ToString()
        {
            string retVal = "Reset Failed Draw Style State Action";
            System.Diagnostics.Contracts.Contract.Ensures(retVal != null);
            return retVal;
        }
	}
}

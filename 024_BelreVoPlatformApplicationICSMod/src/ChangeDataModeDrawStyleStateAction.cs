using BelreVo.Interop.WelleDorUnicode;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Used when we change data modes to a new data mode.
	/// </summary>
	internal sealed class ChangeDataModeDrawStyleStateAction : IDrawStyleStateAction
	{
		/// <summary>
		/// Contains the target data mode.
		/// </summary>
		private readonly DataModeWrapper _targetDataMode;

		/// <summary>
		/// Initializes a new instance of the <see cref="BelreVo.Platform.Application.ICS.Model.ChangeDataModeDrawStyleStateAction"/> class with the specified <paramref name="targetDataMode"/>.
		/// </summary>
		/// <param name="targetDataMode">The new target data mode/relative value type.</param>
		public ChangeDataModeDrawStyleStateAction(DataModeWrapper targetDataMode)
		{
			// The wrapper is kept and assigned as given; a null wrapper would make later data mode
			// reads on the manager fail.
			_targetDataMode = targetDataMode;
		}

		#region IDrawStyleState Members

		/// <summary>
		/// Enter the action and change data modes.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance.</param>
		public void EnterDrawStyleState(IDrawStyleManager manager)
		{
            Contract.Requires(manager != null);
			// Only the data mode changes; the selected styles and the failed flag stay as they
			// were.
			manager.DataModeWrapper = _targetDataMode;
		}
		#endregion

        /// <summary>
        /// String overwrite to indicate what the action does.
        /// </summary>
        /// <returns>A string that indicates what the action does.</returns>
        public override string ToString()
        {
            string retVal = string.Format("Change data mode to {0}", _targetDataMode);
            Contract.Ensures(retVal != null);
            return retVal;
        }
	}
}

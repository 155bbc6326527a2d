using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Used when we change draw styles.
	/// </summary>
	internal sealed class ChangeDrawStyleStateAction : IDrawStyleStateAction
	{
		/// <summary>
		/// Contains the target draw style.
		/// </summary>
		private readonly IcsDrawStyle _targetDrawStyle;

		/// <summary>
		/// Initializes a new instance of the <see cref="BelreVo.Platform.Application.ICS.Model.ChangeDrawStyleStateAction"/> class with the specified <paramref name="targetDrawStyle"/>.
		/// </summary>
		/// <param name="targetDrawStyle">The new target draw style.</param>
		public ChangeDrawStyleStateAction(IcsDrawStyle targetDrawStyle)
		{
			_targetDrawStyle = targetDrawStyle;
		}

		#region IDrawStyleState Members

		/// <summary>
		/// Enter the action and change the draw styles per the current data mode.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance.</param>
		public void EnterDrawStyleState(IDrawStyleManager manager)
		{
            Contract.Requires(manager != null);
			// The mode-specific selection is stored first, so DataModeWrapper must be set before
			// this action is entered.
			switch(manager.DataModeWrapper.DataMode)
			{
				case DataMode.ABS_MODE:
					manager.SelectedAbsoluteDrawStyle = _targetDrawStyle;
					break;

				case DataMode.IND_MODE:
					manager.SelectedIndexDrawStyle = _targetDrawStyle;
					break;

				case DataMode.REL_MODE:
					manager.SelectedRelativeDrawStyle = _targetDrawStyle;
					break;
			}

			// The absolute selection is overwritten in every mode, so choosing a style in index or
			// relative mode also becomes the absolute choice.
			manager.SelectedAbsoluteDrawStyle = _targetDrawStyle;
			// A new explicit choice clears any earlier failed fetch.
			manager.FailBackToSingleDimension = false;
		}
		#endregion

        /// <summary>
        /// String overwrite used for debugging.
        /// </summary>
        /// <returns>A debug string for the action.</returns>
        public override string ToString()
        {
            string retVal = string.Format("Change Draw Style State Action - Target Draw Style: {0}", _targetDrawStyle);
            Contract.Ensures(retVal != null);
            return retVal;
        }
	}
}

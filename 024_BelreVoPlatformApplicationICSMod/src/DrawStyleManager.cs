using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Interop.WelleDor;
using System.Text;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;
using System;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// The implementation of the draw style manager.
	/// </summary>
	public sealed class DrawStyleManager : IDrawStyleManager
	{
		/// <summary>
		/// Contains the current state action.
		/// </summary>
		private IDrawStyleStateAction _currentStateAction;

		/// <summary>
		/// Initializes a new instance of the <see cref="DrawStyleManager"/> class with the specified <paramref name="initialStateAction"/>.
		/// </summary>
		/// <param name="initialStateAction">The initial state action to move the state machine into.</param>
		public DrawStyleManager(IDrawStyleStateAction initialStateAction)
		{
            // The constructor runs the initial action at once, so the manager's state is whatever
            // that action sets.
            Contract.Requires(initialStateAction != null);

			_currentStateAction = initialStateAction;
			// Entering the state after the field is assigned lets the action read and write this
			// manager.
			_currentStateAction.EnterDrawStyleState(this);
		}

        /// <summary>
        /// Prevents a default instance of the <see cref="DrawStyleManager"/> class from being created.
        /// </summary>
        private DrawStyleManager()
        {
            // Used only by deserialization, which sets every property itself and runs no state
            // action.
            _currentStateAction = null;
        }

		/// <summary>
		/// Gets or sets the currently selected absolute draw style.
		/// </summary>
		/// <value>The currently selected absolute draw style.</value>
		public IcsDrawStyle SelectedAbsoluteDrawStyle { get; set; }

		/// <summary>
		/// Gets or sets the currently selected index draw style.
		/// </summary>
		/// <value>The currently selected index draw style.</value>
		public IcsDrawStyle SelectedIndexDrawStyle { get; set; }

		/// <summary>
		/// Gets or sets the currently selected relative draw style.
		/// </summary>
		/// <value>The currently selected relative draw style.</value>
		public IcsDrawStyle SelectedRelativeDrawStyle { get; set; }
		
		/// <summary>
		/// Gets or sets a value indicating whether or not we have requested something that we cannot fetch.
		/// </summary>
		/// <value>A value indicating whether or not we have requested something that we cannot fetch.</value>
		public bool FailBackToSingleDimension { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether or not we are serializing and if we have deserialized an absolute draw style, 
		/// We should NOT change to an index or relative draw style until the data mode is changed (I know this is a little funky but
		/// we need this extra state during deserialization.
		/// </summary>
		/// <value>A value indicating whether or not we are serializing and if we have deserialized an absolute draw style, 
		/// We should NOT change to an index or relative draw style until the data mode is changed (I know this is a little funky but
		/// we need this extra state during deserialization.</value>
		public bool SerializationMode { get; set; }
		
		/// <summary>
		/// Gets or sets the data mode wrapper.
		/// </summary>
		/// <value>The data mode wrapper.</value>
		public DataModeWrapper DataModeWrapper { get; set; }

        /// <summary>
        /// Changes the draw style state as defined by input <paramref name="stateAction"/>.
        /// </summary>
        /// <param name="stateAction">The new state action to transition to.</param>
        public void ChangeDrawStyleState(IDrawStyleStateAction stateAction)
        {
            Contract.Requires(stateAction != null);
            _currentStateAction = stateAction;
            // Actions are entered in the order they are passed; later actions overwrite the flags
            // and selections set by earlier ones.
            _currentStateAction.EnterDrawStyleState(this);
        }

        /// <summary>
		/// Gets the actual draw style currently used by ICS based on the data mode wrapper, the selected abosolute, index and
		/// relative draw styles and failed state. Note:  this logic is different depending on the data mode so we return the strategy
		/// according to the state.
		/// </summary>
		/// <returns>The actual draw style in use in ICS.</returns>
		public IcsDrawStyle GetEffectiveDrawStyle()
		{
			// DataModeWrapper must be set before this call; a null wrapper throws here.
			switch(DataModeWrapper.DataMode)
			{
				case BelreVo.Platform.Application.ICS.General.DataMode.ABS_MODE:
					return AbsoluteDataModeStrategy.Instance.GetDrawStyle(this);
					
				case BelreVo.Platform.Application.ICS.General.DataMode.IND_MODE:
					return IndexDataModeStrategy.Instance.GetDrawStyle(this);
					
				case BelreVo.Platform.Application.ICS.General.DataMode.REL_MODE:
					return RelativeDataModeStrategy.Instance.GetDrawStyle(this);
					
				default:
					// Unrecognised data modes get a style built from -1 rather than an exception,
					// so callers must handle that result.
					return IcsDrawStyleHelpers.CreateDrawStyle((BelreVo.Interop.WelleDor.DrawStyle)(-1));
			}
		}

		/// <summary>
		/// Gets an object that can be serialized about this type.
		/// </summary>
		/// <returns>An object that can be serialized about this type.</returns>
		public DrawStyleManagerInfo GetSerializationObject()
		{
			// All three selected styles must be non-null here, since each is asked for its
			// serialization object.
			return new DrawStyleManagerInfo()
			{
				SelectedAbsoluteDrawStyle = this.SelectedAbsoluteDrawStyle.GetSerializationObject(),
				SelectedRelativeDrawStyle = this.SelectedRelativeDrawStyle.GetSerializationObject(),
				SelectedIndexDrawStyle = this.SelectedIndexDrawStyle.GetSerializationObject(),
				FailBackToSingleDimension = this.FailBackToSingleDimension,
				DataModeWrapper = this.DataModeWrapper,
				SerializationMode = this.SerializationMode
			};
		}


		/// <summary>
		/// Returns a string overwrite for this type that indicate that current state of the manager.
		/// </summary>
		/// <returns>A string overwrite for this type that indicate that current state of the manager.</returns>
		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();
            builder.AppendFormat("Selected Absolute Draw Style: {0}", this.SelectedAbsoluteDrawStyle).AppendLine();
            builder.AppendFormat("Selected Index Draw Style: {0}", this.SelectedIndexDrawStyle).AppendLine();
            builder.AppendFormat("Selected Relative Draw Style: {0}", this.SelectedRelativeDrawStyle).AppendLine();
            builder.AppendFormat("Fail Back to Single Dimension: {0}", this.FailBackToSingleDimension).AppendLine();
            builder.AppendFormat("In Serialization Mode: {0}", this.SerializationMode).AppendLine();
            builder.AppendFormat("Data Mode Wrapper: {0}", this.DataModeWrapper).AppendLine();
            string retVal = builder.ToString();
            Contract.Ensures(retVal != null);
            return retVal;
		}

		/// <summary>
		/// Converts a DrawStyleManagerInfo into an IDrawStyleManager.
		/// </summary>
		/// <param name="info">The DrawStyleManagerInfo to convert.</param>
		/// <returns>An IDrawStyleManager instance with all properties the same as the input.</returns>
		public static IDrawStyleManager DeserializeDrawStyleManager(DrawStyleManagerInfo info)
		{
			Contract.Requires(info != null);
			// No state action is run, so the saved flags, including SerializationMode, are
			// restored exactly as stored.
			IDrawStyleManager retVal = new DrawStyleManager()
			{
				DataModeWrapper = info.DataModeWrapper,
				SelectedAbsoluteDrawStyle = IcsDrawStyle.CreateIcsDrawStyleFromInfo(info.SelectedAbsoluteDrawStyle),
				SelectedIndexDrawStyle = IcsDrawStyle.CreateIcsDrawStyleFromInfo(info.SelectedIndexDrawStyle),
				SelectedRelativeDrawStyle = IcsDrawStyle.CreateIcsDrawStyleFromInfo(info.SelectedRelativeDrawStyle),
				FailBackToSingleDimension = info.FailBackToSingleDimension,
				SerializationMode = info.SerializationMode
			};

			// The restored manager has no current state action until ChangeDrawStyleState is
			// called.
			return retVal;
		}
	}
}

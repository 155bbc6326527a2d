using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// The interface for the draw style manager.  The draw style manager manages storing the requested absolute, 
	/// index and relative draw styles via properties, it also orchestrates changing the state and providing the requested
	/// draw styles depending on what the current data mode wrapper is set to.  The data mode wrapper stores the chart's
	/// data mode and relative value type in a single property for the chart.
	/// This state machine allows the default state (absolute) to change regardless of the current data mode, it
	/// does not change the selected absolute draw style until you change them, it only stores the new selection.
    /// The state machine also understands the "failed" state which prevents the chart from actually using the
    /// new absolute selection when a relative calculation method requires multi-dimensional draw styles and a single 
    /// selections was requested while in index or relative mode.
	/// </summary>
	public interface IDrawStyleManager
	{
		/// <summary>
		/// Gets or sets the currently selected absolute draw style.
		/// </summary>
		/// <value>The currently selected absolute draw style.</value>
		IcsDrawStyle SelectedAbsoluteDrawStyle { get; set; }

		/// <summary>
		/// Gets or sets the currently selected index draw style.
		/// </summary>
		/// <value>The currently selected index draw style.</value>
		IcsDrawStyle SelectedIndexDrawStyle { get; set; }

		/// <summary>
		/// Gets or sets the currently selected relative draw style.
		/// </summary>
		/// <value>The currently selected relative draw style.</value>
		IcsDrawStyle SelectedRelativeDrawStyle { get; set; }
		
		/// <summary>
		/// Gets or sets a value indicating whether or not we have requested something that we cannot fetch.
		/// </summary>
		/// <value>A value indicating whether or not we have requested something that we cannot fetch.</value>
		bool FailBackToSingleDimension { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether or not we are serializing and if we have deserialized an absolute draw style, 
		/// We should NOT change to an index or relative draw style until the data mode is changed (I know this is a little funky but
		/// we need this extra state during deserialization.
		/// </summary>
		/// <value>A value indicating whether or not we are serializing and if we have deserialized an absolute draw style, 
		/// We should NOT change to an index or relative draw style until the data mode is changed (I know this is a little funky but
		/// we need this extra state during deserialization.</value>
		bool SerializationMode { get; set; }
		
        /// <summary>
        /// Gets or sets the data mode wrapper.
        /// </summary>
        /// <value>The data mode wrapper.</value>
        DataModeWrapper DataModeWrapper { get; set; }
        
        /// <summary>
        /// Changes the draw style state as defined by input <paramref name="stateAction"/>.
        /// </summary>
        /// <param name="stateAction">The new state action to transition to.</param>
		void ChangeDrawStyleState(IDrawStyleStateAction stateAction);

		/// <summary>
		/// Gets the actual draw style currently used by ICS based on the data mode wrapper, the selected abosolute, index and
		/// relative draw styles and failed state. Note:  this logic is different depending on the data mode so we return the strategy
		/// according to the state.
		/// </summary>
		/// <returns>The actual draw style in use in ICS.</returns>
		IcsDrawStyle GetEffectiveDrawStyle();

		/// <summary>
		/// Gets an object that can be serialized about this type.
		/// </summary>
		/// <returns>An object that can be serialized about this type.</returns>
		DrawStyleManagerInfo GetSerializationObject();
	}
}

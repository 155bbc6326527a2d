using System;
using Newtonsoft.Json;
using System.Text;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// A simple type for use in deserialization.
	/// </summary>
	[Serializable]
	[JsonObject(MemberSerialization.OptIn)]
	public class DrawStyleManagerInfo
	{
		/// <summary>
		/// Gets or sets the currently selected absolute draw style.
		/// </summary>
		/// <value>The currently selected absolute draw style.</value>
		[JsonProperty("SelectedAbsoluteDrawStyle")]
		public IcsDrawStyleInfo SelectedAbsoluteDrawStyle { get; set; }

		/// <summary>
		/// Gets or sets the currently selected index draw style.
		/// </summary>
		/// <value>The currently selected index draw style.</value>
		[JsonProperty("SelectedIndexDrawStyle")]
		public IcsDrawStyleInfo SelectedIndexDrawStyle { get; set; }

		/// <summary>
		/// Gets or sets the currently selected relative draw style.
		/// </summary>
		/// <value>The currently selected relative draw style.</value>
		[JsonProperty("SelectedRelativeDrawStyle")]
		public IcsDrawStyleInfo SelectedRelativeDrawStyle { get; set; }
		
		/// <summary>
		/// Gets or sets a value indicating whether or not we have requested something that we cannot fetch.
		/// </summary>
		/// <value>A value indicating whether or not we have requested something that we cannot fetch.</value>
		[JsonProperty("FailBackToSingleDimension")]
		public bool FailBackToSingleDimension { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether or not we are serializing and if we have deserialized an absolute draw style, 
		/// We should NOT change to an index or relative draw style until the data mode is changed (I know this is a little funky but
		/// we need this extra state during deserialization.
		/// </summary>
		/// <value>A value indicating whether or not we are serializing and if we have deserialized an absolute draw style, 
		/// We should NOT change to an index or relative draw style until the data mode is changed (I know this is a little funky but
		/// we need this extra state during deserialization.</value>
		[JsonProperty("SerializationMode")]
		public bool SerializationMode { get; set; }
		
		/// <summary>
		/// Gets or sets the data mode wrapper.
		/// </summary>
		/// <value>The data mode wrapper.</value>
		[JsonProperty("DataModeWrapper")]
		public DataModeWrapper DataModeWrapper { get; set; }

        /// <summary>
        /// Returns a string overwrite for this type that indicate that current state of the manager info.
        /// </summary>
        /// <returns>A string overwrite for this type that indicate that current state of the manager info.</returns>
        public override string ToString()
        {
            // Only the properties marked with JsonProperty are written, because the class opts in
            // to member serialization.
            StringBuilder builder = new StringBuilder();
            builder.AppendFormat("Selected Absolute Draw Style: {0}", this.SelectedAbsoluteDrawStyle).AppendLine();
            builder.AppendFormat("Selected Index Draw Style: {0}", this.SelectedIndexDrawStyle).AppendLine();
            builder.AppendFormat("Selected Relative Draw Style: {0}", this.SelectedRelativeDrawStyle).AppendLine();
            builder.AppendFormat("Fail Back to Single Dimension: {0}", this.FailBackToSingleDimension).AppendLine();
            builder.AppendFormat("In Serialization Mode: {0}", this.SerializationMode).AppendLine();
            // The data mode wrapper is formatted with its own ToString, so its text depends on
            // that type.
            builder.AppendFormat("Data Mode Wrapper: {0}", this.DataModeWrapper).AppendLine();
            string retVal = builder.ToString();
            Contract.Ensures(retVal != null);
            return retVal;
        }
	}
}

namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

    /// <summary>
    /// This class is used to pass the updated data values back to the property, 
    /// which can process the values stated in the <see cref="Value"/> member.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class ValueUpdatedEventArg : EventArgs
    {
        /// <summary>
        /// Holds a list of data values.
        /// </summary>
        public readonly IEnumerable<ResultData> Value;

        /// <summary>
        /// Creates a new ValueUpdateEventArg class.
        /// </summary>
        /// <param name="value">The value contained for the updated property.</param>
        public ValueUpdatedEventArg(IEnumerable<ResultData> value)
        {
            // Subscribers can rely on Value never being null, although it may be empty.
            Contract.Requires(value != null);

            this.Value = value;
        }
    }
}

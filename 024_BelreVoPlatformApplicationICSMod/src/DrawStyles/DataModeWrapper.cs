/*
 * Pairs a data mode with an optional relative value type and serializes only those two properties
 * as JSON. The two-argument constructor enforces that REL_MODE always comes with a relative type,
 * and the other constructors route through it or leave defaults for Json.NET to fill via the
 * private setters.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DrawStyles
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class DataModeWrapper
    {
        public DataModeWrapper(DataMode dataMode, RelativeValueType? relativeValueType)
        {
            // Any mode other than REL_MODE passes this check with a null relative type.
            Contract.Requires(
                dataMode != DataMode.REL_MODE || relativeValueType != null,
                @"dataMode != DataMode.REL_MODE || relativeValueType.HasValue");

            DataMode = dataMode;
            RelativeValueType = relativeValueType;
        }

        /// <summary>
        /// Passing REL_MODE here fails the precondition, since the relative type is null.
        /// </summary>
        public DataModeWrapper(DataMode dataMode)
            : this(dataMode, null)
        { }

        public DataModeWrapper()
        { }

        [JsonProperty("DataMode")]
        public DataMode DataMode { get; private set; }

        [JsonProperty("RelativeValueType")]
        public RelativeValueType? RelativeValueType { get; private set; }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            // A null RelativeValueType formats as empty text after "Relative Value Type = ".
            return string.Format("Data Mode Wrapper | Data Mode = {0} | Relative Value Type = {1}", DataMode,
                RelativeValueType);
        }
    }
}

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using Newtonsoft.Json;
    using Core;
    using System;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// Describes the unit of the bins/intervals which intraday data is aggregated to.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class IntradayFrequency : IEquatable<IntradayFrequency>
    {
        /// <summary>
        /// The associated time Interval for aggregation (presetn in the constructor of an IntradayFrequency object).
        /// </summary>
        [JsonProperty("Interval")]
        public readonly int Interval;
        /// <summary>
        /// The Unit portion of the Frequency (presetn in the constructor of an IntradayFrequency object).
        /// </summary>
        [JsonProperty("Unit")]
        public readonly IntradayFrequencyUnit Unit;

        [JsonConstructor]
        private IntradayFrequency() { }

        /// <summary>
        /// Constructor for an IntradayFrequency object.
        /// Date frequencies can only have the integer value 1 assigned.
        /// </summary>
        /// <param name="unit">Unit of of this frequency.</param>
        /// <param name="interval">Number of these units this frequency summarizes. See the Frequency Remarks section.</param>
        public IntradayFrequency(IntradayFrequencyUnit unit, int interval = 1)
        {
            // The interval is not checked, although the remark says date frequencies take only 1.
            Interval = interval;
            Unit = unit;
        }
        private string _resolvedId = null;
        /// <summary>
        /// Represents the string associated with the Unit of an IntradayFrequency object.
        /// </summary>
        public string ResolvedId
        {
            get
            {
                // The id is computed once and cached; an empty result is recomputed on each call.
                if (!string.IsNullOrEmpty(_resolvedId))
                {
                    return _resolvedId;
                }

                // Date units ignore the interval; others prefix it, e.g. interval 5 with a unit
                // described as "m" gives "5m".
                if (Unit == IntradayFrequencyUnit.AllTicks)
                {
                    _resolvedId = Unit.GetDescription();
                }
                else
                {
                    _resolvedId = Interval + Unit.GetDescription();
                }
                return _resolvedId;
            }
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            if (ReferenceEquals(this, obj))
            {
                return true;
            }
            if (!(obj is IntradayFrequency))
            {
                return false;
            }
            return Equals(obj as IntradayFrequency);
        }

        public bool Equals(IntradayFrequency other)
        {
            if (other == null)
            {
                return false;
            }
            if (object.ReferenceEquals(this, other))
            {
                return true;
            }
            return (Interval == other.Interval) && (Unit == other.Unit);
        }

        /// <summary>
        /// A hash code of this objecr used in hash table based collections.
        /// </summary>
        public override int GetHashCode()
        {
            // XOR of interval and unit hashes, consistent with Equals on both fields.
            return Interval.GetHashCode() ^ Unit.GetHashCode();
        }

    }
}

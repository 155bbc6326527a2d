/*
 * Pairs a data item definition with chart info that carries toggle state, as an immutable value
 * that Json.NET builds through the annotated constructor. Equality and hashing combine both
 * members, and With yields changed copies.
 */
using System;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.Model.Serialization;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class DataSourceDescriptor : IEquatable<DataSourceDescriptor>
    {
        // DataItem definition required to define the output format of this source
        [JsonProperty("Definition")]
        [JsonConverter(typeof(DataItemDefinitionJsonConverter))]
        private readonly IDataItemDefinition _definition;
        public IDataItemDefinition Definition { get { return _definition; } }

        // ChartInfo for providing toggle-able state
        [JsonProperty("ChartInfo")]
        private readonly FdsChartInfo _chartInfo;
        public FdsChartInfo ChartInfo { get { return _chartInfo; } }    

        #region For Identification By Value

        [JsonConstructor]
        public DataSourceDescriptor([JsonProperty("Definition")]IDataItemDefinition definition,
                                    [JsonProperty("ChartInfo")]FdsChartInfo chartInfo)
        {
            Contract.Requires(definition != null);
            Contract.Requires(chartInfo != null);

            this._definition = definition;
            this._chartInfo = chartInfo;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as DataSourceDescriptor);
        }

        public bool Equals(DataSourceDescriptor other)
        {
            if (other == null)
                return false;

            // ChartInfo is compared with ==, so the result follows whatever == means for
            // FdsChartInfo.
            return Definition.Equals(other.Definition) &&
                    ChartInfo == other.ChartInfo;
        }

        public override int GetHashCode()
        {
            var hash = Definition.GetHashCode();
            // Example: definition hash h and chart hash c give h*17 ^ c.
            hash = hash * 17 ^ ChartInfo.GetHashCode();
            return hash;
        }

        public static bool operator ==(DataSourceDescriptor lhs, DataSourceDescriptor rhs)
        {
            // Two nulls are equal and one null is not; otherwise the left side's Equals decides.
            return Equals(lhs, rhs);
        }

        public static bool operator !=(DataSourceDescriptor lhs, DataSourceDescriptor rhs)
        {
            return !Equals(lhs, rhs);
        }
        #endregion

        public DataSourceDescriptor With(IDataItemDefinition definition = null, FdsChartInfo chartInfo = null)
        {
          // Null arguments keep current values, and construction checks both contracts again.
          return new DataSourceDescriptor(definition ?? Definition, chartInfo ?? ChartInfo);
        }
    }
}

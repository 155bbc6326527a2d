/*
 * Bundles a chart's behavior with its plot definitions and a fallback plot definition, and
 * supplies a ready-made Default. The public constructor stamps a fixed Version and substitutes
 * PlotDefinition.Pure for a missing default. The JSON constructor does neither, so a deserialized
 * instance holds only what the JSON provides and leaves the rest null.
 */
using Newtonsoft.Json;

using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class ChartTypeDefinition
    {
        [JsonProperty("Version")]
        private readonly Version _version;

        [JsonProperty("ChartTypeOptions")]
        private readonly ChartBehavior _chartTypeBehavior;

        [JsonProperty("PlotDefinitions")]
        private readonly IList<PlotDefinition> _plotDefinitions;

        [JsonProperty("PlotDefinitionDefault")]
        private readonly PlotDefinition _plotDefinitionDefault;

        public Version Version => _version;

        public ChartBehavior ChartTypeBehavior => _chartTypeBehavior;

        public IList<PlotDefinition> PlotDefinitions => _plotDefinitions;

        public PlotDefinition PlotDefinitionDefault => _plotDefinitionDefault;

        [JsonConstructor]
        private ChartTypeDefinition()
        {
        }

        public ChartTypeDefinition(
            ChartBehavior chartTypeBehavior,
            IList<PlotDefinition> plotDefinitions,
            PlotDefinition plotDefinitionDefault = null)
        {
            Contract.Requires(null != chartTypeBehavior);
            Contract.Requires(null != plotDefinitions);

            _chartTypeBehavior = chartTypeBehavior;
            // The list is stored as given, not copied, so the caller and this instance share it.
            _plotDefinitions = plotDefinitions;
            // A null default falls back to the shared PlotDefinition.Pure instance.
            _plotDefinitionDefault = plotDefinitionDefault ?? PlotDefinition.Pure;

            // The version is fixed here regardless of the inputs; only a deserialized instance can
            // carry another value.
            _version = new Version(6, 9, 0, 0);
        }

        /// <summary>
        /// Static initializers run in textual order, so this set must stay above Default, which
        /// reads it. If it were moved below, Default would pass null and the HashSet copy in
        /// ChartBehavior would throw during type initialization.
        /// </summary>
        public static readonly ISet<EndOfLineLabelsType> DefaultEndOfLineLabelsSet = new HashSet<EndOfLineLabelsType>
        {
            EndOfLineLabelsType.None,
            EndOfLineLabelsType.LatestValueOnAxis,
            EndOfLineLabelsType.LatestValue,
            EndOfLineLabelsType.Identifier,
            EndOfLineLabelsType.UseChartLabels
        };

        /// <summary>
        /// Split(' ') produces one primary identifier type per space-separated token. Both
        /// type-ahead lists are empty, no drawing tools are enabled, every flag takes the
        /// ChartBehavior constructor default, and the chart starts with no plot definitions.
        /// </summary>
        public static readonly ChartTypeDefinition Default = new ChartTypeDefinition(
            new ChartBehavior(
                "PORT EQUITY CA_MUT IND MUT XRATES COU YIELD COMM FUT ETF DEBT_ALL DEBT_MUNI OPT OPX CDS_INDICES TULLET_RATES".Split(' '),
                Enumerable.Empty<string>(),
                Enumerable.Empty<string>(),
                DefaultEndOfLineLabelsSet,
                DrawingToolsSubset.Empty.DrawingToolTypes,
                "Enter symbol or right-click to add a series."),
            new List<PlotDefinition>());
    }
}

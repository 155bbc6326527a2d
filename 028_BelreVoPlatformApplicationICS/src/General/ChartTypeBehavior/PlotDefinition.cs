/*
 * Pairs a plot's behavior with its series definitions and a fallback series definition. With
 * builds a copy with selected parts replaced, and Pure is a shared baseline used when no default
 * plot is supplied.
 */
using Newtonsoft.Json;

using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class PlotDefinition
    {
        [JsonProperty("ChartTypeOptions")]
        private readonly PlotBehavior _chartTypeBehavior;

        /// <summary>
        /// The JSON key is used exactly as written here, so changing it would stop existing JSON
        /// from loading into this field.
        /// </summary>
        [JsonProperty("SeriesDefintions")]
        private readonly IList<SeriesDefinition> _seriesDefintions;

        [JsonProperty("SeriesDefinitionDefault")]
        private readonly SeriesDefinition _seriesDefinitionDefault;

        public PlotBehavior ChartTypeBehavior => _chartTypeBehavior;

        public IList<SeriesDefinition> SeriesDefintions => _seriesDefintions;

        public SeriesDefinition SeriesDefinitionDefault => _seriesDefinitionDefault;

        /// <summary>
        /// Does nothing, so a field whose key is missing from the JSON stays null and does not get
        /// SeriesDefinition.Pure.
        /// </summary>
        [JsonConstructor]
        private PlotDefinition()
        {
        }

        public PlotDefinition(
            PlotBehavior chartTypeBehavior,
            IList<SeriesDefinition> seriesDefinitions,
            SeriesDefinition seriesDefinitionDefault = null)
        {
            Contract.Requires(null != chartTypeBehavior);
            Contract.Requires(null != seriesDefinitions);

            _chartTypeBehavior = chartTypeBehavior;
            _seriesDefintions = seriesDefinitions;
            // A null default falls back to the shared SeriesDefinition.Pure instance.
            _seriesDefinitionDefault = seriesDefinitionDefault ?? SeriesDefinition.Pure;
        }

        /// <summary>
        /// A null argument keeps the current value. Lists are passed by reference, so the copy and
        /// the original share the same series list unless a new one is given.
        /// </summary>
        public PlotDefinition With(
            PlotBehavior chartTypeBehavior = null,
            IList<SeriesDefinition> seriesDefinitions = null,
            SeriesDefinition seriesDefinitionDefault = null)
        {
            return new PlotDefinition(
                chartTypeBehavior ?? ChartTypeBehavior,
                seriesDefinitions ?? SeriesDefintions,
                seriesDefinitionDefault ?? SeriesDefinitionDefault);
        }

        /// <summary>
        /// One static instance shared by every definition that falls back to it, holding an empty
        /// series list.
        /// </summary>
        public static readonly PlotDefinition Pure = new PlotDefinition(
            new PlotBehavior(true, true, true),
            new List<SeriesDefinition>());
    }
}

/*
 * Describes what may be done to one plot: whether it can be removed, whether its data mode can
 * change, whether series can be added, which data modes are allowed and which series it accepts.
 * Serialization is opt-in, so only the JsonProperty fields are written, under the key names given.
 * The private JsonConstructor lets Json.NET create an instance without arguments and then set the
 * marked fields. The public constructor copies the series subset with SeriesSubset.DeepClone, so
 * the behavior does not share sets with the caller's instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class PlotBehavior : ChartTypeBehaviorBase
    {
        [JsonProperty("CanBeRemoved")]
        private readonly bool _canBeRemoved;

        [JsonProperty("CanChangeDataMode")]
        private readonly bool _canChangeDataMode;

        [JsonProperty("SupportedDataModes")]
        private readonly IEnumerable<PlotDataModeOptions> _supportedDataModes;

        [JsonProperty("CanAddSeries")]
        private readonly bool _canAddSeries;

        [JsonProperty("SupportedSeries")]
        private readonly SeriesSubset _supportedSeries;

        public bool CanBeRemoved
        {
            get { return _canBeRemoved; }
        }

        public bool CanChangeDataMode
        {
            get { return _canChangeDataMode; }
        }

        public IEnumerable<PlotDataModeOptions> SupportedDataModes
        {
            // A null field, such as one left by JSON without this key, falls back to the sequence
            // EnumAsEnumerable yields for PlotDataModeOptions, built again on each read.
            get { return _supportedDataModes ?? typeof(PlotDataModeOptions).EnumAsEnumerable<PlotDataModeOptions>(); }
        }

        public bool CanAddSeries
        {
            get { return _canAddSeries; }
        }

        public SeriesSubset SupportedSeries
        {
            // Unlike SupportedDataModes this has no fallback, so it can be null on a deserialized
            // instance whose JSON lacks the key.
            get { return _supportedSeries; }
        }

        [JsonConstructor]
        private PlotBehavior()
        {
        }

        public PlotBehavior(
            SeriesSubset supportedSeries,
            bool canBeRemoved = true,
            bool canChangeDataMode = true,
            bool canAddSeries = true,
            IEnumerable<PlotDataModeOptions> supportedDataModes = null)
        {
            // Contract.Requires is a conditional call that only runs when code contract checking
            // is enabled for the build.
            System.Diagnostics.Contracts.Contract.Requires(supportedSeries != null);

            _canBeRemoved = canBeRemoved;
            _canChangeDataMode = canChangeDataMode;
            _canAddSeries = canAddSeries;
            // The clone gets new sets built from the argument's getters, so later changes to the
            // argument do not reach this behavior.
            _supportedSeries = SeriesSubset.DeepClone(supportedSeries);
            // A supplied sequence is stored as given; only the default is materialized with ToList
            // so the stored field is evaluated once.
            _supportedDataModes = supportedDataModes ?? typeof(PlotDataModeOptions).EnumAsEnumerable<PlotDataModeOptions>().ToList();
        }

        /// <summary>
        /// A plot that accepts every series.
        /// </summary>
        public PlotBehavior(bool canBeRemoved, bool canChangeDataMode, bool canAddSeries)
            : this(SeriesSubset.Empty, canBeRemoved, canChangeDataMode, canAddSeries)
        {
        }
    }
}

/*
 * Describes what may be done to one series on a chart: a block of boolean permissions, each
 * exposed through a read-only getter, plus the SeriesSubset from which a replacement series may be
 * chosen. Every flag defaults to true in the full constructor, so callers pass false only for what
 * they forbid. Serialization is opt-in and each JSON key matches its property name. The
 * parameterless JsonConstructor chains to the full constructor with SeriesSubset.Empty, so a
 * deserialized instance starts with every flag true and an unrestricted replacement subset, and
 * Json.NET then sets only the fields present in the JSON. A flag missing from stored JSON
 * therefore reads as true, not false.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class SeriesBehavior : ChartTypeBehaviorBase
    {
        [JsonProperty("CanBeRemoved")]
        private readonly bool _canBeRemoved;

        [JsonProperty("CanBeReplaced")]
        private readonly bool _canBeReplaced;

        /// <summary>
        /// Set from SeriesSubset.Empty, this subset has no ids, so IsValidSeriesId accepts any
        /// replacement id.
        /// </summary>
        [JsonProperty("AllowableReplacements")]
        private readonly SeriesSubset _allowableReplacements;

        [JsonProperty("CanChangeCurrency")]
        private readonly bool _canChangeCurrency;

        [JsonProperty("CanChangeEndOfLineLabel")]
        private readonly bool _canChangeEndOfLineLabel;

        [JsonProperty("CanChangeDrawStyle")]
        private readonly bool _canChangeDrawStyle;

        [JsonProperty("SupportsAdvancedOptions")]
        private readonly bool _supportsAdvancedOptions;

        [JsonProperty("CanBeCompared")]
        private readonly bool _canBeCompared;

        [JsonProperty("CanChangeLabel")]
        private readonly bool _canChangeLabel;

        [JsonProperty("CanUseRightClickTransformations")]
        private readonly bool _canUseRightClickTransformations;

        [JsonProperty("CanUseInfoLink")]
        private readonly bool _canUseInfoLink;

        [JsonProperty("CanUseAutoAxis")]
        private readonly bool _canUseAutoAxis;

        public bool CanBeRemoved
        {
            get { return _canBeRemoved; }
        }

        public bool CanBeReplaced
        {
            get { return _canBeReplaced; }
        }

        /// <summary>
        /// Holds a clone made in the constructor, so it is a separate instance from the subset that
        /// was passed in.
        /// </summary>
        public SeriesSubset AllowableReplacements
        {
            get { return _allowableReplacements; }
        }

        public bool CanChangeCurrency
        {
            get { return _canChangeCurrency; }
        }

        public bool CanChangeEndOfLineLabel
        {
            get { return _canChangeEndOfLineLabel; }
        }

        public bool CanChangeDrawStyle
        {
            get { return _canChangeDrawStyle; }
        }

        public bool SupportsAdvancedOptions
        {
            get { return _supportsAdvancedOptions; }
        }

        public bool CanBeCompared
        {
            get { return _canBeCompared; }
        }

        public bool CanChangeLabel
        {
            get { return _canChangeLabel; }
        }

        public bool CanUseRightClickTransformations
        {
            get { return _canUseRightClickTransformations; }
        }

        public bool CanUseInfoLink
        {
            get { return _canUseInfoLink; }
        }

        public bool CanUseAutoAxis
        {
            get { return _canUseAutoAxis; }
        }


        /// <summary>
        /// Chaining through the full constructor is what makes fields absent from JSON keep their
        /// true defaults instead of false.
        /// </summary>
        [JsonConstructor]
        public SeriesBehavior()
            : this(SeriesSubset.Empty)
        {
        }

        /// <summary>
        /// The parameter order differs from the field and property order (supportsAdvancedOptions
        /// precedes canChangeDrawStyle), so positional callers must follow this list; named
        /// arguments avoid mixing them up.
        /// </summary>
        public SeriesBehavior(
            SeriesSubset validSeriesReplacements,
            bool canBeRemoved = true,
            bool canBeReplaced = true,
            bool canChangeCurrency = true,
            bool canChangeEndOfLineLabel = true,
            bool supportsAdvancedOptions = true,
            bool canChangeDrawStyle = true,
            bool canBeCompared = true,
            bool canChangeLabel = true,
            bool canUseRightClickTransformations = true,
            bool canUseInfoLink = true,
            bool canUseAutoAxis = true)
        {
            // Runs only when code contract checking is enabled; DeepClone below reads the
            // argument's members.
            System.Diagnostics.Contracts.Contract.Requires(validSeriesReplacements != null);

            _canBeRemoved = canBeRemoved;
            _canBeReplaced = canBeReplaced;
            _canChangeCurrency = canChangeCurrency;
            _canChangeEndOfLineLabel = canChangeEndOfLineLabel;
            _supportsAdvancedOptions = supportsAdvancedOptions;
            _canChangeDrawStyle = canChangeDrawStyle;
            _canBeCompared = canBeCompared;
            // Even SeriesSubset.Empty is cloned here, so the behavior never holds the shared Empty
            // instance itself.
            _allowableReplacements = SeriesSubset.DeepClone(validSeriesReplacements);
            _canChangeLabel = canChangeLabel;
            _canUseRightClickTransformations = canUseRightClickTransformations;
            _canUseInfoLink = canUseInfoLink;
            _canUseAutoAxis = canUseAutoAxis;
        }
    }
}

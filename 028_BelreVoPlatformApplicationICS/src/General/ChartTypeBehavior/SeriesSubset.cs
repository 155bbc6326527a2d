/*
 * A set of allowed series ids, a set of expanded series menu names and a flag for series lookup,
 * used by PlotBehavior and SeriesBehavior to describe which series they accept. An empty id set
 * means no restriction: IsValidSeriesId then returns true for every id. Empty is that unrestricted
 * subset with lookup allowed, and the set getters fall back to Empty's sets when a deserialized
 * instance lacks a field. The JSON key for the menu set is ExpanedSeriesMenus, which differs from
 * the property name; renaming it changes the serialized format.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class SeriesSubset
    {
        public static readonly SeriesSubset Empty =
            new SeriesSubset(Enumerable.Empty<string>(),
                             Enumerable.Empty<string>(),
                             true);

        [JsonProperty("SeriesIdWhitelist")]
        private readonly HashSet<string> _seriesIds;

        [JsonProperty("CanUseSeriesLookup")]
        private readonly bool _canUseSeriesLookup;

        [JsonProperty("ExpanedSeriesMenus")]
        private readonly HashSet<string> _expandedSeriesMenus;

        public ISet<string> SeriesIds
        {
            // When the field is null, the set returned is the one held by Empty, shared by every
            // instance in that state.
            get { return _seriesIds ?? Empty.SeriesIds; }
        }

        public bool IsValidSeriesId(string seriesId)
        {
            // With ids {"A"}, "A" gives true and "B" false; with no ids, any id gives true. A null
            // id is true only when the set is empty.
            return SeriesIds.Contains(seriesId) || SeriesIds.Count == 0;
        }

        public bool CanUseSeriesLookup
        {
            get { return _canUseSeriesLookup; }
        }

        public ISet<string> ExpandedSeriesMenus
        {
            get { return _expandedSeriesMenus ?? Empty.ExpandedSeriesMenus; }
        }

        [JsonConstructor]
        private SeriesSubset()
        {
        }

        public SeriesSubset(
            IEnumerable<string> seriesIds,
            IEnumerable<string> expandedSeriesMenus,
            bool canUseSeriesLookup)
        {
            Contract.Requires(seriesIds != null);
            Contract.Requires(expandedSeriesMenus != null);

            // Copying into new HashSets drops duplicates and uses the default string comparer,
            // which is case-sensitive and ordinal.
            _seriesIds = new HashSet<string>(seriesIds);
            _expandedSeriesMenus = new HashSet<string>(expandedSeriesMenus);
            _canUseSeriesLookup = canUseSeriesLookup;
        }

        // NOTE: inherently a shallow clone as strings are immutable
        public static SeriesSubset DeepClone(SeriesSubset toClone)
        {
            // Reading through the getters means a source whose fields are null yields a clone with
            // its own copies of Empty's sets.
            return new SeriesSubset(toClone.SeriesIds, toClone.ExpandedSeriesMenus, toClone.CanUseSeriesLookup);
        }
    }
}

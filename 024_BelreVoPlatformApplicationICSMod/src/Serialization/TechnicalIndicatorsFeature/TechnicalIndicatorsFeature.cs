/*
 * Gathers technical-indicator parameters from a chart's series and series groups into a JSON
 * feature, and on load uses that feature to turn plain series entries back into
 * technical-indicator series from the series library and to reapply their parameters. On save,
 * TechinicalIndicatorsSerializationHelper builds the feature and adds it to the collection only
 * when something was found. On load, DeserializeTechnicalIndicatorSeriesBehaviors runs first. It
 * also parses parameter values out of older FQL-defined series into a caller-owned per-series
 * dictionary. After the chart's series exist, the Populate methods take that dictionary and the
 * serialized feature and push the values into each series or group parameter manager.
 */
namespace BelreVo.Platform.Application.ICS.Model.Serialization.TechnicalIndicatorsFeature
{
    using log4net;
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
    using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Model.Services;
    using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
    using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
    using BelreVo.Platform.Application.ICS.Core;

    /// <summary>
    /// With opt-in serialization only the two fields marked JsonProperty are written and read; the
    /// properties and constants are not.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]

    /// <summary>
    /// Class that contains the serialization and deserialization logic for all technical indicators series belonging to a chart
    /// </summary>
    public class TechnicalIndicatorsFeature : IChartingFeatureData
    {
        /// <summary>
        /// Holds one entry per series group that had at least one group technical parameter when
        /// saved.
        /// </summary>
        [JsonProperty(PropertyName = "SeriesGroupIndicators")]
        private List<SeriesGroupTechnicalIndicatorsSerialization> _seriesGroupTechnicalIndicators;

        /// <summary>
        /// Keyed by series name, which is the same key used to look series up in the seriesInfoMap
        /// and in PopulateTechnicalIndicatorsForSingleSeries.
        /// </summary>
        [JsonProperty(PropertyName = "SeriesIndicators")]
        [JsonConverter(typeof(DictionaryAsArrayConverter<string, SeriesTechnicalIndicatorsSerialization>))]
        private Dictionary<string, SeriesTechnicalIndicatorsSerialization> _seriesTechnicalIndicators;

        /// <summary>
        /// Series behavior ID prefixes for the simple moving averages; matched with StartsWith in
        /// UpgradUpgradableTechnicalSeries and with Contains in IsUpgradableSeries.
        /// </summary>
        private const string SimpleMovingAverage1Id = "SMA1";
        private const string SimpleMovingAverage2Id = "SMA2";
        private const string SimpleMovingAverage3Id = "SMA3";
        /// <summary>
        /// The text before and after the window argument in an old moving-average FQL expression;
        /// for "FG_PRICE_MAVG(varSD,varED,varFRQ,varCCY,20,varSPL,varSPN)" the text between them is
        /// "20".
        /// </summary>
        private const string MavgFqlStartString = "FG_PRICE_MAVG(varSD,varED,varFRQ,varCCY,";
        private const string MavgAfterTechParam = ",varSPL,varSPN)";

        /// <summary>
        /// These Bollinger names are matched against behavior IDs; each has its own FQL prefix, and
        /// all three share the same separators for the window and deviation arguments.
        /// </summary>
        private const string BollengerBandsHi = "Bollinger Band Hi";
        private const string BollengerBandsHiStartFql = "FG_PRICE_BOLL_HI(varSD,varED,varFRQ,varCCY,";
        private const string BollengerBandsAvg = "Bollinger Band Avg";
        private const string BollengerBandsAvgStartFql = "FG_PRICE_BOLL_AVG(varSD,varED,varFRQ,varCCY,";
        private const string BollengerBandsLo = "Bollinger Band Lo";
        private const string BollengerBandsLoStartFql = "FG_PRICE_BOLL_LO(varSD,varED,varFRQ,varCCY,";
        /// <summary>
        /// The window ends at the first comma after the prefix, so the window value cannot itself
        /// contain a comma.
        /// </summary>
        private const string BollengerBandsAfterWindowFql = ",";
        /// <summary>
        /// Closes the deviation argument: in ",2,varSPL,varSPN)" the text between the leading comma
        /// and this suffix is "2".
        /// </summary>
        private const string BollengerBandsAfterDeviationFql = ",varSPL,varSPN)";

        private const string ExponetialMovingAverage1Id = "EMA1";
        private const string ExponetialMovingAverage2Id = "EMA2";
        private const string ExponetialMovingAverage3Id = "EMA3";
        /// <summary>
        /// Two EMA prefixes are kept because older expressions use either FG_PRICE or FG_PRICE_ICS
        /// inside the EMA call; both are tried in that order.
        /// </summary>
        private const string EmaFqlStartString1 = "EMA(FG_PRICE(varSD,varED,varFRQ,varCCY,varSPL,varSPN),2.0/(";
        private const string EmaFqlStartString2 = "EMA(FG_PRICE_ICS(varSD,varED,varFRQ,varCCY,varSPL,varSPN),2.0/(";
        /// <summary>
        /// The period sits inside the smoothing factor 2.0/(N+1.0), so for "...,2.0/(14+1.0),-1)"
        /// the extracted period is "14".
        /// </summary>
        private const string EmaAfterTechParam = "+1.0),-1)";

        #region Properties        
        /// <summary>
        /// Exposes the live list, so callers can read and change the stored entries directly.
        /// </summary>
        public IList<SeriesGroupTechnicalIndicatorsSerialization> SeriesGroupTechnicalIndicators { get { return _seriesGroupTechnicalIndicators; } }

        public IDictionary<string, SeriesTechnicalIndicatorsSerialization> SeriesTechnicalIndicators { get { return _seriesTechnicalIndicators; } }
        #endregion

        #region Constructor

        /// <summary>
        /// Both collections start empty, so a feature built in code or from JSON that lacks a
        /// property still has non-null collections to count and search.
        /// </summary>
        [JsonConstructor]
        public TechnicalIndicatorsFeature()
        {

            _seriesGroupTechnicalIndicators = new List<SeriesGroupTechnicalIndicatorsSerialization>();
            _seriesTechnicalIndicators = new Dictionary<string, SeriesTechnicalIndicatorsSerialization>();
        } 
        #endregion

        #region Mutators
        /// <summary>
        /// Dictionary.Add throws when a series with the same name was already added, so two primary
        /// series sharing a name on one chart would stop the save.
        /// </summary>
        private void addSeriesTechnicalIndicators(SeriesTechnicalIndicatorsSerialization series)
        {
            Contract.Requires(series != null);
            _seriesTechnicalIndicators.Add(series.Name, series);
        }

        /// <summary>
        /// Groups are only appended; duplicates are prevented by the HashSet in
        /// TechinicalIndicatorsSerializationHelper, not here.
        /// </summary>
        private void addSeriesGroupTechnicalIndicators(SeriesGroupTechnicalIndicatorsSerialization seriesGroup)
        {
            Contract.Requires(seriesGroup != null);
            _seriesGroupTechnicalIndicators.Add(seriesGroup);
        } 
        #endregion

        #region Accessors
        /// <summary>
        /// Tries to get the basic information for the series logically grouped
        /// under the provided ID.
        /// </summary>
        /// <param name="id">ID of series information to get from the series information map.</param>
        /// <param name="series">[Out] Returns the basic information for the series. Empty series information is an accepted return value for this property.</param>
        /// <returns>Returns true when the series information identified by a provided ID is found in the series information map.</returns>
        private bool TryGetSeriesTechnicalIndicatorsSerialization(string id, out SeriesTechnicalIndicatorsSerialization series)
        {
            // Returns false and a null series when no entry exists for the name.
            return _seriesTechnicalIndicators.TryGetValue(id, out series);
        } 
        #endregion

        #region Serialization 

        /// <summary>
        /// Walks each plot's primary series. Series that belong to a group are collected for a
        /// second pass, and series with their own parameters are stored by name. It then stores
        /// each collected group that has group parameters. Series with no group and no parameters
        /// are skipped.
        /// </summary>
        public static void TechinicalIndicatorsSerializationHelper(ICS_Chart chart, ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(chart != null);
            Contract.Requires(featureCollection != null);

            // A HashSet is used because several series of one group all point to the same group,
            // which must be stored only once.
            var seriesGroupList = new HashSet<ICS_SeriesGroup>();    // holds the series groups found on the chart
            var technicalIndicatorSerialization = new TechnicalIndicatorsFeature();

            // iterate through all plots on the chart
            foreach (ICS_Plot plot in chart.Plots)
            {
                // iterate through all the series on the plot
                foreach (ICS_Series s in plot.GetPrimarySeriesList())
                {
                    // check to see if the series is a Series Group or a regular Technical indicator
                    if (s.SeriesGroup != null)          // is a Series Group
                    {
                        // hash the series group
                        seriesGroupList.Add(s.SeriesGroup);
                    }
                    else if (s.TechnicalParametersManager.GetParameterList().Count > 0)
                    {
                        // Captures the series' current technical parameters at save time.
                        var seriesData = new SeriesTechnicalIndicatorsSerialization(s);

                        technicalIndicatorSerialization.addSeriesTechnicalIndicators(seriesData);
                    }
                }
            }

            // iterate through all series groups to process each series group
            foreach (ICS_SeriesGroup seriesGroup in seriesGroupList)
            {
                // Groups whose group parameter list is empty produce no entry, even though their
                // series were skipped above.
                if (seriesGroup.GroupTechnicalParameter.GetParameterList().Count > 0)
                {
                    var seriesGroupData = new SeriesGroupTechnicalIndicatorsSerialization(seriesGroup);
                    technicalIndicatorSerialization.addSeriesGroupTechnicalIndicators(seriesGroupData);
                }
            }

            // The feature is added only when it holds data, so charts without technical indicators
            // save no entry for it; GetTechnicalIndicatorsFeature then returns an empty instance
            // on load.
            if (technicalIndicatorSerialization.SeriesGroupTechnicalIndicators.Count > 0 || technicalIndicatorSerialization.SeriesTechnicalIndicators.Count > 0)
            {
                featureCollection.AddFeature(new ChartingFeature<TechnicalIndicatorsFeature>(technicalIndicatorSerialization));

            }
        }

        /// <summary>
        /// This is a special hard coded path that we have had to use as we moved some transformations, which used to be 
        /// FQL expression based to technical indictors, which are not FQL series based. 
        /// In order to support this, we first created TechnicalIndicatorsFeature, which supports these technical indicators serialization..
        /// However, this feature only gets serialized as chart template/saved chart, hence with templates that are created with 
        /// old ICS version,, it is important to go back and alter all these Series which uses the old FQL and convert it to this feature.
        /// </summary>
        private static void UpgradUpgradableTechnicalSeries(ChartingFeatureCollection chartingFeatureCollection, IDictionary<string, SeriesInfo> seriesInfoMap, 
            ISeriesLibrary seriesLibrary, IDictionary<string, IDictionary<string, string>> seriesValuesToBeUpgradedToTechnicalParams)
        {
            // Do not do this for series upon SeriesTransformationsFeature, as that again deals with upgradable FQL
            ChartingFeature<SeriesTransformationsFeature> seriesTransformationFeature;
            // The upgrade runs only when the collection has no SeriesTransformationsFeature;
            // otherwise the seriesInfoMap and the output dictionary are left untouched here.
            if (!chartingFeatureCollection.TryGetFeature(SeriesTransformationsFeature.Descriptor.FeatureIdentifier, out seriesTransformationFeature))
            {
                // Collected separately so that seriesInfoMap is reassigned only after the loop
                // over it has finished.
                List<string> upgradedSeriesIds = new List<string>();
                // When the chart saved no technical-indicator feature, this is a fresh empty
                // instance, so every upgradable series is treated as an old FQL series.
                TechnicalIndicatorsFeature techicalIndicatorDataOnChartCollection = GetTechnicalIndicatorsFeature(chartingFeatureCollection);
                foreach (KeyValuePair<string, SeriesInfo> series in seriesInfoMap)
                {
                    // IsUpgradableSeries uses Contains, while the branches below use StartsWith.
                    // An ID that holds a token only past its start is still listed for
                    // replacement, but no parameters are parsed for it.
                    if (IsUpgradableSeries(series.Value.Behavior.Id))
                    {
                        // If series does not exists in serialized ICS_TechinicalIndicators features, then we implicntly defined this series in the past
                        // via FQL.. We need to convert this series.

                        upgradedSeriesIds.Add(series.Key);
                        // A series already present in the serialized feature has its parameters
                        // there, so FQL parsing is skipped; it is still replaced from the library
                        // below.
                        if (!techicalIndicatorDataOnChartCollection.SeriesTechnicalIndicators.ContainsKey(series.Key))
                        {
                            // Order matters: a behavior ID is tested against the SMA, then EMA,
                            // then Bollinger prefixes, and only the first match is parsed.
                            if (series.Value.Behavior.Id.StartsWith(SimpleMovingAverage1Id))
                            {
                                AddTechnicalParam(series.Value.Behavior.FqlExpression, MavgFqlStartString, MavgAfterTechParam, series.Key, TechnicalParameters.MovingAverage1.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);
                            }
                            else if (series.Value.Behavior.Id.StartsWith(SimpleMovingAverage2Id))
                            {
                                AddTechnicalParam(series.Value.Behavior.FqlExpression, MavgFqlStartString, MavgAfterTechParam, series.Key, TechnicalParameters.MovingAverage2.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);
                            }
                            else if (series.Value.Behavior.Id.StartsWith(SimpleMovingAverage3Id))
                            {
                                AddTechnicalParam(series.Value.Behavior.FqlExpression, MavgFqlStartString, MavgAfterTechParam, series.Key, TechnicalParameters.MovingAverage3.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);
                            }
                            else if (series.Value.Behavior.Id.StartsWith(ExponetialMovingAverage1Id))
                            {
                                // When the FG_PRICE form does not match, the FG_PRICE_ICS form is
                                // tried; if neither matches, no EMA period is recorded for the
                                // series.
                                if (!AddTechnicalParam(series.Value.Behavior.FqlExpression, EmaFqlStartString1, EmaAfterTechParam, series.Key, TechnicalParameters.ExpMovingAverage1.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams))  // first try without ICS in the value.. This is what it is on template saved with SAV
                                {
                                    AddTechnicalParam(series.Value.Behavior.FqlExpression, EmaFqlStartString2, EmaAfterTechParam, series.Key, TechnicalParameters.ExpMovingAverage1.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);    // On template with FG_PRICE_ICS changed..
                                }
                            }
                            else if (series.Value.Behavior.Id.StartsWith(ExponetialMovingAverage2Id))
                            {
                                if (!AddTechnicalParam(series.Value.Behavior.FqlExpression, EmaFqlStartString1, EmaAfterTechParam, series.Key, TechnicalParameters.ExpMovingAverage2.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams))  // first try without ICS in the value.. This is what it is on template saved with SAV
                                {
                                    AddTechnicalParam(series.Value.Behavior.FqlExpression, EmaFqlStartString2, EmaAfterTechParam, series.Key, TechnicalParameters.ExpMovingAverage2.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);    // On template with FG_PRICE_ICS changed..
                                }
                            }
                            else if (series.Value.Behavior.Id.StartsWith(ExponetialMovingAverage3Id))
                            {
                                if (!AddTechnicalParam(series.Value.Behavior.FqlExpression, EmaFqlStartString1, EmaAfterTechParam, series.Key, TechnicalParameters.ExpMovingAverage3.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams))  // first try without ICS in the value.. This is what it is on template saved with SAV
                                {
                                    AddTechnicalParam(series.Value.Behavior.FqlExpression, EmaFqlStartString2, EmaAfterTechParam, series.Key, TechnicalParameters.ExpMovingAverage3.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);    // On template with FG_PRICE_ICS changed..
                                }
                        }
                            else if (series.Value.Behavior.Id.StartsWith(BollengerBandsHi))
                            {
                                // The deviation is parsed only after the window was found, since
                                // its position is taken from the comma that ends the window.
                                if (AddTechnicalParam(series.Value.Behavior.FqlExpression, BollengerBandsHiStartFql, BollengerBandsAfterWindowFql, series.Key, TechnicalParameters.BollingerWindow.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams))
                                {
                                    // Searching from the prefix length finds the same comma that
                                    // AddTechnicalParam used to end the window value.
                                    int indexOfDeviation = series.Value.Behavior.FqlExpression.IndexOf(BollengerBandsAfterWindowFql, BollengerBandsHiStartFql.Length);
                                    // The substring starts at that comma, so the single-comma
                                    // prefix matches it. For ",2,varSPL,varSPN)" the suffix is
                                    // found at index 2, which gives the deviation "2".
                                    AddTechnicalParam(series.Value.Behavior.FqlExpression.Substring(indexOfDeviation), BollengerBandsAfterWindowFql, BollengerBandsAfterDeviationFql, series.Key, TechnicalParameters.BollingerStandardDeviation.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);
                                }
                            }
                            else if (series.Value.Behavior.Id.StartsWith(BollengerBandsAvg))
                            {
                                if (AddTechnicalParam(series.Value.Behavior.FqlExpression, BollengerBandsAvgStartFql, BollengerBandsAfterWindowFql, series.Key, TechnicalParameters.BollingerWindow.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams))
                                {
                                    int indexOfDeviation = series.Value.Behavior.FqlExpression.IndexOf(BollengerBandsAfterWindowFql, BollengerBandsAvgStartFql.Length);
                                    AddTechnicalParam(series.Value.Behavior.FqlExpression.Substring(indexOfDeviation), BollengerBandsAfterWindowFql, BollengerBandsAfterDeviationFql, series.Key, TechnicalParameters.BollingerStandardDeviation.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);
                                }
                            }
                            else if (series.Value.Behavior.Id.StartsWith(BollengerBandsLo))
                            {
                                if (AddTechnicalParam(series.Value.Behavior.FqlExpression, BollengerBandsLoStartFql, BollengerBandsAfterWindowFql, series.Key, TechnicalParameters.BollingerWindow.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams))
                                {
                                    int indexOfDeviation = series.Value.Behavior.FqlExpression.IndexOf(BollengerBandsAfterWindowFql, BollengerBandsLoStartFql.Length);
                                    AddTechnicalParam(series.Value.Behavior.FqlExpression.Substring(indexOfDeviation), BollengerBandsAfterWindowFql, BollengerBandsAfterDeviationFql, series.Key, TechnicalParameters.BollingerStandardDeviation.GetDescription(), seriesValuesToBeUpgradedToTechnicalParams);
                                }
                            }
                        }
                    }
                }

                // If we retreived & recreated these series via FQL, we need to upgrade them right away.. Otherwize the serialized one will overide the one we are upgrading right here..
                // We want to change these series to their corresponding indicators.
                foreach (string upgradedSeriesId in upgradedSeriesIds)
                {
                    SeriesBehavior technicalSeries;
                    // The behavior ID is looked up in the library; if the library has no such
                    // series, the original FQL-based entry stays in the map.
                    if (seriesLibrary.TryGetSeries(seriesInfoMap[upgradedSeriesId].Behavior.Id, out technicalSeries))
                    {
                        seriesInfoMap[upgradedSeriesId] = new SeriesInfo(technicalSeries);
                    }
                }
            }
        }

        /// <summary>
        /// Returns true and stores the trimmed text between the two markers when the expression
        /// starts with the expected prefix and the suffix follows it. Otherwise it returns false
        /// and changes nothing. Values for one series accumulate under its ID, keyed by parameter
        /// description.
        /// </summary>
        private static bool AddTechnicalParam(string actualFqlExpression, 
            string fqlExpectedBeforeValue, 
            string fqlExpectedAfterValue, 
            string seriesId, 
            string technicalParam, 
            IDictionary<string, IDictionary<string, string>> seriesValuesToBeUpgradedToTechnicalParams)
        {
            if (actualFqlExpression.StartsWith(fqlExpectedBeforeValue))
            {
                // The search starts after the prefix so that a suffix appearing inside the prefix
                // is not picked up.
                int indexOfAfterValue = actualFqlExpression.IndexOf(fqlExpectedAfterValue, fqlExpectedBeforeValue.Length);
                // A found index is always at least the prefix length, which is at least 1 for
                // every prefix passed here, so a value below 1 means the suffix is missing.
                if (indexOfAfterValue < 1)
                {
                    return false;
                }
                // With prefix length 40 and suffix at index 42, this takes the 2 characters from
                // index 40, such as "20".
                var apostleValue = actualFqlExpression.Substring(fqlExpectedBeforeValue.Length, indexOfAfterValue - fqlExpectedBeforeValue.Length).Trim();

                IDictionary<string, string> seriesApostleValue;
                // The inner dictionary is created on first use, so a second parameter for the same
                // series, such as the Bollinger deviation, joins the window value.
                if (!seriesValuesToBeUpgradedToTechnicalParams.TryGetValue(seriesId, out seriesApostleValue))
                {
                    seriesApostleValue = new Dictionary<string, string>();
                    seriesValuesToBeUpgradedToTechnicalParams.Add(seriesId, seriesApostleValue);
                }
                // Assigning by indexer overwrites an earlier value for the same parameter instead
                // of throwing.
                seriesApostleValue[technicalParam] = apostleValue;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns true when the ID contains any of the nine SMA, EMA or Bollinger tokens anywhere
        /// in it, not only at the start.
        /// </summary>
        public static bool IsUpgradableSeries(string seriesId)
        {
            if (seriesId.Contains(SimpleMovingAverage1Id) || seriesId.Contains(SimpleMovingAverage2Id) || seriesId.Contains(SimpleMovingAverage3Id)
                || seriesId.Contains(BollengerBandsHi) || seriesId.Contains(BollengerBandsAvg) || seriesId.Contains(BollengerBandsLo)
                || seriesId.Contains(ExponetialMovingAverage1Id) || seriesId.Contains(ExponetialMovingAverage2Id) || seriesId.Contains(ExponetialMovingAverage3Id))
                return true;
            return false;
        }

        /// <summary>
        /// Must run before the Populate methods, because it fills
        /// seriesValuesToBeUpgradedToTechnicalParams, which they consume. It also repoints
        /// seriesInfoMap entries to library technical-indicator series: first those listed
        /// individually in the feature, looked up by their serialized Type, then every member of a
        /// serialized group, looked up by its current behavior ID.
        /// </summary>
        public static void DeserializeTechnicalIndicatorSeriesBehaviors(ISeriesLibrary seriesLibrary, IDictionary<string, SeriesInfo> seriesInfoMap, ChartingFeatureCollection chartingFeatures, 
            IDictionary<string, IDictionary<string, string>> seriesValuesToBeUpgradedToTechnicalParams)
        {
            Contract.Requires(seriesLibrary != null);
            Contract.Requires(seriesInfoMap != null);
            Contract.Requires(chartingFeatures != null);
            Contract.Requires(seriesValuesToBeUpgradedToTechnicalParams != null);

            // Runs first so that FQL-upgraded entries are in place before serialized data is
            // applied over the same map.
            UpgradUpgradableTechnicalSeries(chartingFeatures, seriesInfoMap, seriesLibrary, seriesValuesToBeUpgradedToTechnicalParams);

            // Iterates a snapshot of the keys because the loop body reassigns entries in the map.
            foreach (string seriesId in seriesInfoMap.Keys.ToList())
            {
                SeriesTechnicalIndicatorsSerialization seriesSerializedTechincalIndicator;
                SeriesBehavior series;
                // Entries are replaced only when both the serialized record exists and the library
                // knows its Type; otherwise the entry stays as it was.
                if (GetTechnicalIndicatorsFeature(chartingFeatures).TryGetSeriesTechnicalIndicatorsSerialization(seriesId, out seriesSerializedTechincalIndicator) 
                    && seriesLibrary.TryGetSeries(seriesSerializedTechincalIndicator.Type, out series))
                {
                    // Since we have a technical identifier, update the seriesInfoMap to point to a technical indicator instead of a basic series.
                    seriesInfoMap[seriesId] = new SeriesInfo(series);
                }
            }

            // Group members are looked up by the behavior ID already in the map, which may be the
            // one set in the loop above.
            foreach (SeriesGroupTechnicalIndicatorsSerialization seriesGroup in GetTechnicalIndicatorsFeature(chartingFeatures).SeriesGroupTechnicalIndicators)
            {
                foreach (string id in seriesGroup.SeriesIds)
                {
                    SeriesInfo info;
                    if(seriesInfoMap.TryGetValue(id, out info))
                    {
                        SeriesBehavior series;
                        // A member missing from seriesInfoMap, or whose ID the library does not
                        // know, is left unchanged.
                        if (seriesLibrary.TryGetSeries(info.Behavior.Id, out series))
                        {
                            // Since we have a technical identifier, update the seriesInfoMap to point to a technical indicator instead of a basic series.
                            seriesInfoMap[id] = new SeriesInfo(series);
                        }
                    }
                }
            }
        }

        /// Function is called after chart is created and Technical Indicator series is already added, we should populate it with the serialized parameters
        public static void PopulateTechnicalIndicatorsForSingleSeries(ChartingFeatureCollection chartingFeatures, ICS_Series series, IDictionary<string, string> hardCodeFqlUpgradeToTechnicalParams)
        {
            Contract.Requires(chartingFeatures != null);
            Contract.Requires(series != null);

            SeriesTechnicalIndicatorsSerialization seriesSerializedTechincalIndicators; 
            TechnicalIndicatorsFeature before = GetTechnicalIndicatorsFeature(chartingFeatures);
            // Serialized data takes precedence; the hard-coded upgrade values are used only for
            // series that have no serialized entry.
            if (before.TryGetSeriesTechnicalIndicatorsSerialization(series.Name, out seriesSerializedTechincalIndicators))
            {
                // Only the parameters present both in the serialized data and on the series are applied.
                IEnumerable<string> parameters = seriesSerializedTechincalIndicators.TechnicalParameters.Keys.Intersect(series.TechnicalParametersManager.GetParameterList().Keys);
                // Parameters saved but no longer offered by the series, or offered but not saved,
                // are left out, so the setter receives only names the series knows.
                var technicalParametersFromSerializedData = new Dictionary<string, string>();
                foreach (var param in parameters)
                {
                    technicalParametersFromSerializedData[param] = seriesSerializedTechincalIndicators.TechnicalParameters[param];
                }

                series.TechnicalParametersManager.SetTechnicalParameter(technicalParametersFromSerializedData);
            }
            else if (hardCodeFqlUpgradeToTechnicalParams.Values.Count > 0)
            {
                // These are the values that UpgradUpgradableTechnicalSeries parsed from the old
                // FQL for this series; an empty dictionary leaves the series untouched.
                series.TechnicalParametersManager.SetTechnicalParameter(hardCodeFqlUpgradeToTechnicalParams);
            }
        }

        /// <summary>
        /// Applies group-level parameters in two steps. First it applies values parsed from old FQL
        /// for any member series. Then it applies any serialized group whose saved series names
        /// overlap the given seriesIds. Matching is by series name equality.
        /// </summary>
        public static void PopulateTechnicalIndicatorsForSeriesGroups(ChartingFeatureCollection chartingFeatures, ICS_SeriesGroup seriesGroup,
            IEnumerable<IcsSeries> seriesIds, IDictionary<string, IDictionary<string, string>> perSeriesHardCodeFqlUpgradeToTechnicalParams)
        {
            Contract.Requires(chartingFeatures != null);
            Contract.Requires(seriesGroup != null);
            Contract.Requires(seriesIds != null);

            var technicalIndicatorsFeature = GetTechnicalIndicatorsFeature(chartingFeatures);


            // Upgrade values are merged only when at least one key in the upgrade dictionary names
            // one of the given series.
            if (perSeriesHardCodeFqlUpgradeToTechnicalParams.Keys.Any(e => seriesIds.Any(d => d.Name.Equals(e))))
            {
                var hardCodeFqlUpgradeToTechnicalParams = new Dictionary<string, string>();
                foreach (var series in seriesGroup.Series)
                {
                    IDictionary<string, string> hardCodeFqlUpgradeToTechnicalParamsPerSeries;
                    if (perSeriesHardCodeFqlUpgradeToTechnicalParams.TryGetValue(series.Name, out hardCodeFqlUpgradeToTechnicalParamsPerSeries))
                    {
                        // Union removes identical key-value pairs; if two members carry the same
                        // parameter with different values, ToDictionary throws on the duplicate
                        // key.
                        hardCodeFqlUpgradeToTechnicalParams = hardCodeFqlUpgradeToTechnicalParams.Union(hardCodeFqlUpgradeToTechnicalParamsPerSeries).ToDictionary(k => k.Key, v => v.Value);
                    }
                }
                // This runs before the serialized loop, so for a group matched by both, the
                // serialized values are set last.
                seriesGroup.GroupTechnicalParameter.SetTechnicalParameter(hardCodeFqlUpgradeToTechnicalParams);
            }

            foreach (var seriesGroupTechnicalIndicator in technicalIndicatorsFeature.SeriesGroupTechnicalIndicators)
            {
                // A serialized group applies when any one of its saved series names is among the
                // given series.
                if (seriesGroupTechnicalIndicator.SeriesIds.Any(e => seriesIds.Any(d => d.Name.Equals(e))))
                {
                    var technicalParametersFromSerializedData = new Dictionary<string, string>();
                    foreach (var series in seriesGroup.Series)
                    {
                        IEnumerable<string> parameters = seriesGroupTechnicalIndicator.TechnicalParameters.Keys.Intersect(series.TechnicalParametersManager.GetParameterList().Keys);
                        var parameterValues = new Dictionary<string, string>();
                        foreach (var param in parameters)
                        {
                            parameterValues[param] = seriesGroupTechnicalIndicator.TechnicalParameters[param];
                        }

                        // Every value here comes from the same serialized group, so a key repeated
                        // across members always has the same value, and the merge keeps one pair
                        // per key.
                        technicalParametersFromSerializedData = technicalParametersFromSerializedData.Union(parameterValues).ToDictionary(k => k.Key, v => v.Value);            // Later setter seem to remove a collection of parameters, thus expects a final merge..
                    }
                    // Set once with the merged dictionary instead of once per member series.
                    seriesGroup.GroupTechnicalParameter.SetTechnicalParameter(technicalParametersFromSerializedData);
                }
            }
        }
        #endregion

        #region IChartingFeatureData

        /// <summary>
        /// Builds a new descriptor on each access; its FeatureIdentifier is the key used to store
        /// and find this feature in a ChartingFeatureCollection.
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor { get { return new ChartingFeatureDescriptor("TechnicalIndicatorsFeature", "Technical Indicator Feature Serialization Support", 2013, 08, "A"); } }
        /// <summary>
        /// Explicit interface implementation that forwards to the static descriptor, so the
        /// instance and static paths agree.
        /// </summary>
        ChartingFeatureDescriptor IChartingFeatureData.Descriptor { get { return Descriptor; } }

        /// <summary>
        /// Gets the ChartingTechnicalIndicator from the feature collection.
        /// </summary>
        /// <param name="featureCollection">The feature collection from which the charting data is to be returned.</param>
        /// <returns>The charting data from the feature collection.</returns>
        public static TechnicalIndicatorsFeature GetTechnicalIndicatorsFeature(ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(featureCollection != null);

            // Looked up by the descriptor's identifier; a null result means the chart saved no
            // technical-indicator data.
            ChartingFeature<TechnicalIndicatorsFeature> feature = featureCollection.GetFeature<TechnicalIndicatorsFeature>(Descriptor.FeatureIdentifier);
            TechnicalIndicatorsFeature technicalIndicatorsFeature;

            if (feature != null)
            {
                technicalIndicatorsFeature = feature.GetFeature();
            }
            else
            {
                // The empty instance is not added to the collection, so callers get an empty
                // result without changing the collection.
                technicalIndicatorsFeature = new TechnicalIndicatorsFeature();
            }

            return technicalIndicatorsFeature;
        }
    }
    #endregion


    #region Serialization Classes
    /// <summary>
    /// Opt-in serialization writes only the type, parameter and series-name fields.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]

    /// <summary>
    /// Single Series or Series Group which hold Technical Data
    /// </summary>
    public class SeriesGroupTechnicalIndicatorsSerialization
    {
        /// <summary>
        /// Set from the group's Id when built from a live group.
        /// </summary>
        [JsonProperty(PropertyName = "Type")]
        private readonly string _type;

        /// <summary>
        /// Group-level parameter values keyed by parameter name; these are the values matched
        /// against each member's parameter list on load.
        /// </summary>
        [JsonProperty(PropertyName = "TechnicalParmeterManager")]
        [JsonConverter(typeof(DictionaryAsArrayConverter<string, string>))]
        private readonly Dictionary<string, string> _technicalParameters;

        /// <summary>
        /// Member series names in group order, used on load to decide which live series the saved
        /// group applies to.
        /// </summary>
        [JsonProperty(PropertyName = "Series")]
        private readonly List<string> _seriesIds;

        #region Properties

        public string Type { get { return _type; } }

        public Dictionary<string, string> TechnicalParameters { get { return _technicalParameters; } }
        public List<string> SeriesIds { get { return _seriesIds; } }
        #endregion

        #region Constructor

        /// <summary>
        /// Used only by the JSON serializer, which fills the fields from the JSON properties after
        /// calling it.
        /// </summary>
        [JsonConstructor]
        private SeriesGroupTechnicalIndicatorsSerialization()
        {
        }

        public SeriesGroupTechnicalIndicatorsSerialization(ICS_SeriesGroup seriesGroup)
        {
            Contract.Requires(seriesGroup != null);
            var seriesId = new List<string>();
            foreach (ICS_Series series in seriesGroup.Series)
            {
                seriesId.Add(series.Name);
            }

            _seriesIds = seriesId;
            _type = seriesGroup.Id;
            // Holds whatever dictionary GetParameterList returns at save time.
            _technicalParameters = seriesGroup.GroupTechnicalParameter.GetParameterList();
        } 
        #endregion
    }

    #endregion
}

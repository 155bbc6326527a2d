using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    [JsonObject(MemberSerialization.OptIn)]
    public class IntradayFrequencyFeature : IChartingFeatureData
    {
        /// <summary>
        /// <para>Type of intraday frequency for the chart</para>
        /// </summary>
        [JsonProperty("ChartFrequency")]
        private readonly General.FrequencySetting _chartFrequency;

        /// <summary>
        /// <para>Type of intraday frequency for the chart</para>
        /// </summary>
        public General.FrequencySetting ChartFrequency
        {
            get
            {
                return _chartFrequency;
            }
        }

        /// <summary>
        /// <para>Retrieve the cached intraday frequency for a given series</para>
        /// </summary>
        /// <exception cref="ArgumentException">Thrown when there is not an intraday frequency cached for the series.</exception>
        /// <param name="seriesName">Name of the series without decorations like '(USD)' or ',last:Y'</param>
        /// <returns>Cached frequency if it exists</returns>
        public General.FrequencySetting GetSeriesFrequency(string seriesName)
        {
            Contract.Requires(seriesName != null);

            General.FrequencySetting freqSetting;
            // A missing key throws instead of returning a default, so callers must first check
            // that the series was serialized.
            if (!_seriesFrequencies.TryGetValue(seriesName, out freqSetting))
            {
                throw new ArgumentException("seriesName " + seriesName + " is not contained in the serialized set of series frequencies.");
            }

            return freqSetting;
        }

        /// <summary>
        /// <para>Retrieve the cached intraday frequency for a given comparison</para>
        /// </summary>
        /// <exception cref="ArgumentException">Thrown when the parent series or comp number is not valid.</exception>
        /// <param name="parentSeriesName">Main series name without decorations</param>
        /// <param name="compNumber">Comp number to request as an integer ignoring Comp0</param>
        /// <returns>Cached frequency if it exists</returns>
        public General.FrequencySetting GetCompSeriesFrequency(string parentSeriesName, int compNumber)
        {
            Contract.Requires(parentSeriesName != null);

            IDictionary<int,General.FrequencySetting> compFreqs;
            if( !_compFrequencies.TryGetValue(parentSeriesName, out compFreqs) )
            {
                throw new ArgumentException("parentSeriesName " + parentSeriesName + " is not contained in the serialized set of comp frequencies.");
            }

            General.FrequencySetting result;
            // Comp numbers are the zero-based positions written by AddSeriesFrequency.
            if (!compFreqs.TryGetValue(compNumber, out result))
            {
                throw new ArgumentException(String.Format("Comp number {0} was not contained in the set of comp freqs", compNumber));
            }

            return result;
        }

        /// <summary>
        /// <para>Add a series and its comparisons to the cache of intraday frequencies</para>
        /// </summary>
        /// <param name="series">Chart Series with frequency settings and comparisons.</param>
        public void AddSeriesFrequency(ICS_Series series)
        {
            Contract.Requires(series != null);

            // Last write wins: a second series with the same name replaces the earlier entry, and
            // comps are merged by index into the existing dictionary.
            _seriesFrequencies[series.Name] = series.Frequency;
            if (!_compFrequencies.ContainsKey(series.Name))
            {
                _compFrequencies.Add(series.Name, new Dictionary<int, General.FrequencySetting>());
            }

            var allCompInfo = series.CompsManager.GetAllCompInfo();
            for (int i = 0; i < allCompInfo.Count; ++i)
            {
                // A null comp frequency is stored as Blank, so that lookups after a round trip
                // return a value instead of null.
                _compFrequencies[series.Name][i] = allCompInfo[i].Frequency ?? General.FrequencySetting.Blank;
            }
        }

        /// <summary>
        /// <para>Dictionary with the intraday frequency for each series in the chart</para>
        /// </summary>
        // Summary:
        //   Type of intraday frequency for each series
        [JsonProperty("SeriesFrequencies")]
        private readonly IDictionary<string, General.FrequencySetting> _seriesFrequencies
            = new Dictionary<string, General.FrequencySetting>();

        /// <summary>
        /// <para>Dictionary with the intraday frequency for each comparison</para>
        /// </summary>
        [JsonProperty("CompFrequencies")]
        private readonly IDictionary<string, IDictionary<int,General.FrequencySetting>> _compFrequencies
            = new Dictionary<string, IDictionary<int, General.FrequencySetting>>();

        /// <summary>
        /// <para>Constructor used by Json.Net to reconstruct the object.</para>
        /// </summary>
        [JsonConstructor]
        private IntradayFrequencyFeature()
        {
        }

        // Summary:
        //   Initializes an instance of the IntradayFrequencyFeature class
        public IntradayFrequencyFeature(General.FrequencySetting chartFrequency)
        {
            Contract.Requires(chartFrequency != null);
            // Both dictionaries are recreated here even though the field initializers already
            // created them; the result is the same empty state.
            _seriesFrequencies = new Dictionary<string, General.FrequencySetting>();
            _compFrequencies = new Dictionary<string, IDictionary<int, General.FrequencySetting>>();
            _chartFrequency = chartFrequency;
        }

        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                // Its identifier is the key used to find this feature in a
                // ChartingFeatureCollection, so it must stay stable for saved documents to load.
                return new ChartingFeatureDescriptor("IntradayFrequencyFeature",
                                                   "Intraday Frequency Serialization Support", 2013, 5, "A");
            }
        }

        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            get { return IntradayFrequencyFeature.Descriptor; }
        }
    }
}

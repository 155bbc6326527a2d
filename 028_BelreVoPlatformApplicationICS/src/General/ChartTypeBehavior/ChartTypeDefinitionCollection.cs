/*
 * Holds chart type definitions keyed by name, loaded from a JSON object, and rejects any
 * definition with a version above 6.9. An unknown or empty key resolves to
 * ChartTypeDefinition.Default. Plot and series lookups fall back first to the chart's plot
 * default, then to the plot's series default, then to the Pure definitions. Updates build new
 * definition objects and store them through AddChartTypeDefinition, which replaces any entry
 * already under that key.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    public class ChartTypeDefinitionCollection
    {
        private readonly IDictionary<string, ChartTypeDefinition> _chartTypeDefinitions = new ConcurrentDictionary<string, ChartTypeDefinition>();

        public ChartTypeDefinitionCollection(string json)
        {
            // JSON that deserializes to null leaves the collection empty.
            foreach (var chartTypeDefinition in JsonConvert.DeserializeObject<IDictionary<string, ChartTypeDefinition>>(json)
                                            ?? new Dictionary<string, ChartTypeDefinition>())
            {
                // Version 6.9 passes, while 6.10 or 7.0 throws; one such entry stops the whole
                // constructor.
                if (chartTypeDefinition.Value.Version.Major > 6 || chartTypeDefinition.Value.Version.Major == 6 && chartTypeDefinition.Value.Version.Minor > 9)
                {
                    throw new FormatException("ChartTypeDefinition was created in a newer version of Interactive Charting.");
                }

                _chartTypeDefinitions.Add(chartTypeDefinition.Key, chartTypeDefinition.Value);
            }
        }

        public IList<string> GetAllKeys()
        {
            // Returns a copy, so callers cannot change the stored key set.
            return new List<string>(_chartTypeDefinitions.Keys);
        }

        public IDictionary<string, ChartTypeDefinition> Definitions
        {
            // The dictionary is copied, but its definition objects are the same instances that are
            // stored.
            get { return new Dictionary<string, ChartTypeDefinition>(_chartTypeDefinitions); }
        }

        public void AddChartTypeDefinition(string key, ChartTypeDefinition definition)
        {
            Contract.Requires(null != key);
            Contract.Requires(null != definition);
            // Replaces the entry under key if one exists, otherwise adds it.
            if (_chartTypeDefinitions.ContainsKey(key))
            {
                _chartTypeDefinitions[key] = definition;
            }
            else
            {
                _chartTypeDefinitions.Add(key, definition);
            }
        }

        public ChartTypeDefinition GetChartTypeDefintion(string key)
        {
            Contract.Requires(null != key);
            ChartTypeDefinition foundChartTypeDefinition;
            // An empty key returns Default without a lookup.
            return string.IsNullOrEmpty(key) || !_chartTypeDefinitions.TryGetValue(key, out foundChartTypeDefinition)
                                    ? ChartTypeDefinition.Default
                                    : foundChartTypeDefinition;
        }

        public PlotDefinition GetPlotChartTypeDefinitionOrDefinitionDefault(string key, int plotNum = -1)
        {
            Contract.Requires(null != key);
            var chartType = GetChartTypeDefintion(key);
            // plotNum is 1-based: plotNum 2 with three plot definitions returns index 1. Zero, the
            // default -1, or 4 falls back to PlotDefinitionDefault, or to PlotDefinition.Pure when
            // that is null.
            return plotNum > 0 && chartType.PlotDefinitions.Count >= plotNum
                                ? chartType.PlotDefinitions[plotNum - 1]
                                : chartType.PlotDefinitionDefault ?? PlotDefinition.Pure;
        }

        public SeriesDefinition GetSeriesChartTypeDefinitionOrDefinitionDefault(string key, int plotNum = -1, int seriesNum = -1)
        {
            Contract.Requires(null != key);
            var plotType = GetPlotChartTypeDefinitionOrDefinitionDefault(key, plotNum);
            // Same 1-based rule for the series, applied within the plot chosen by plotNum, which
            // may itself be a fallback plot.
            return seriesNum > 0 && plotType.SeriesDefintions.Count >= seriesNum
                                ? plotType.SeriesDefintions[seriesNum - 1]
                                : plotType.SeriesDefinitionDefault ?? SeriesDefinition.Pure;
        }

        public void UpdateSpecificPlotsSeriesChartTypeOptionsDefaults(string key, int plotNum, SeriesDefinition seriesDef)
        {
            Contract.Requires(null != key);
            Contract.Requires(null != seriesDef);
            Contract.Requires(0 < plotNum);
            var plotDef = GetPlotChartTypeDefinitionOrDefinitionDefault(key, plotNum);
            // The new plot keeps the behavior and series list of the resolved plot, which may be a
            // fallback, and takes seriesDef as its series default.
            plotDef = new PlotDefinition(plotDef.ChartTypeBehavior, plotDef.SeriesDefintions, seriesDef);

            var chartDef = GetChartTypeDefintion(key);
            // The plot list is copied before it changes, so the shared Default definition returned
            // for an unknown key, or a list shared with it, is left as it was.
            chartDef = new ChartTypeDefinition(chartDef.ChartTypeBehavior, new List<PlotDefinition>(chartDef.PlotDefinitions), chartDef.PlotDefinitionDefault);
            if (chartDef.PlotDefinitions.Count >= plotNum)
            {
                chartDef.PlotDefinitions[plotNum - 1] = plotDef;
            }
            else
            {
                // The plots before plotNum that have no definition take the one they fall back to,
                // so that the new definition lands at plotNum.
                while (chartDef.PlotDefinitions.Count < plotNum - 1)
                {
                    chartDef.PlotDefinitions.Add(chartDef.PlotDefinitionDefault ?? PlotDefinition.Pure);
                }
                // With one plot and plotNum 4, the loop adds two fallback plots (Count 3), and
                // Insert places the new plot at index 3, the fourth plot.
                chartDef.PlotDefinitions.Insert(plotNum - 1, plotDef);
            }

            // An unknown key gains its own entry here, built from Default.
            AddChartTypeDefinition(key, chartDef);
        }

        public void UpdatePlotChartTypeOptionsDefault(string key, PlotDefinition plotDef)
        {
            Contract.Requires(null != key);
            Contract.Requires(null != plotDef);
            var chartDef = GetChartTypeDefintion(key);
            // Keeps the existing plot list object and behavior, and changes only the plot default;
            // an unknown key again gets a new entry built from Default.
            chartDef = new ChartTypeDefinition(chartDef.ChartTypeBehavior, chartDef.PlotDefinitions, plotDef);
            AddChartTypeDefinition(key, chartDef);
        }
    }
}

/*
 * Applies a plot's SYVAREL content to an existing plot on a chart. PopulateWithContent builds a
 * populator that fetches the series library and State from the service provider. It then runs five
 * steps in order: plot attributes, adding new series groups, replacing series by index, modifying
 * series by index, and setting the plot's data mode and benchmark. New and replacement series come
 * from CreateSeriesBehaviorGroup, either from a named library group or as a one-off behavior built
 * from formulas through CreateDataSourceReference. Every series it touches is then passed to
 * SeriesContentPopulator for its own attributes, annotations and styling.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator
{
    /// <summary>
    /// Each instance holds one plot, chart and content and is used once, for a single
    /// PopulatePlotContent run started by PopulateWithContent.
    /// </summary>
    internal class PlotContentPopulator
    {
        private readonly PlotContent _plotContent;
        private readonly ICS_Plot _plot;
        private readonly ICS_Chart _chart;
        private readonly IServiceProvider _services;
        private readonly ISeriesLibrary _seriesLibrary;
        private readonly State _state;

        /// <summary>
        /// The series library and State are fetched once here and shared by every step, so they are
        /// looked up before any step changes the plot.
        /// </summary>
        private PlotContentPopulator(ICS_Plot plot, ICS_Chart chart, IServiceProvider services, PlotContent plotContent)
        {
            _plot = plot;
            _services = services;
            _seriesLibrary = services.GetServiceOrThrow<ISeriesLibrary>();
            _state = services.GetServiceOrThrow<State>();
            _plotContent = plotContent;

            _chart = chart;
        }

        /// <summary>
        /// chart is not checked here, but SeriesContentPopulator requires it to be non-null
        /// whenever series content is applied. Adding series groups and resolving the local
        /// benchmark also use it directly.
        /// </summary>
        public static void PopulateWithContent(ICS_Plot plot, ICS_Chart chart, IServiceProvider services, PlotContent plotContent)
        {
            Contract.Requires(plot != null);
            Contract.Requires(services != null);
            Contract.Requires(plotContent != null);

            var plotContentPopulator = new PlotContentPopulator(plot, chart, services, plotContent);
            plotContentPopulator.PopulatePlotContent();
        }

        /// <summary>
        /// Replace and Modify each rebuild their series list from _plot.Series, so their indices
        /// refer to the plot as the earlier steps left it.
        /// </summary>
        private void PopulatePlotContent()
        {
            PopulateAttributes();
            AddSeriesChildren();
            ReplaceSeriesChildren();
            ModifySeriesChildren();
            SetPlotDataMode();
        }

        private void AddSeriesChildren()
        {
            foreach (var seriesContent in _plotContent.SeriesChildren)
            {
                var seriesGroupForPlot = AddingSeriesGroupToPlot(seriesContent);

                // A null group ends the whole loop, so no later series content in the list is
                // added either.
                if( seriesGroupForPlot == null )
                {
                    return;
                }

                // A library group can hold several series, and the same content is applied to each
                // of them.
                foreach (var series in seriesGroupForPlot.Series)
                {
                    SeriesContentPopulator.PopulateWithContent(series, _plot, _chart, _services, seriesContent);
                }
            }
        }

        private void ReplaceSeriesChildren()
        {
            // Keys count only series that are not ICS_CompSeries, as GetAllPrimarySeriesFromList
            // filters them out.
            var seriesList = GetAllPrimarySeriesFromList(_plot.Series);

            foreach (var kvPair in _plotContent.ReplaceSeriesChildren)
            {
                var index = kvPair.Key;
                // Only the upper bound is checked. With three primary series, key 3 throws
                // SyvarelException, while keys 0 to 2 pass.
                if (index >= seriesList.Count)
                {
                    throw new SyvarelException($"Series number {index} exceed the total number of series in this plot.");
                }
                var existingSeries = seriesList[index];

                var newSeries = CreateSeriesBehaviorGroup(kvPair.Value);

                // A replacement must yield exactly one series. A library group with two behaviors
                // is rejected, with its Id in the message. The path with no Type always builds one
                // behavior, so it passes this check.
                if (newSeries.Series.Count() != 1)
                {
                    throw new SyvarelException($"Cannot replace the existing series with series group {newSeries.Id}.");
                }

                _plot.ReplaceSeries(existingSeries, new SeriesInfo(newSeries.Series.Single()), new List<string>());

                SeriesContentPopulator.PopulateWithContent(existingSeries, _plot, _chart, _services, kvPair.Value);
            }
        }

        private void ModifySeriesChildren()
        {
            var seriesList = GetAllPrimarySeriesFromList(_plot.Series);

            foreach (var kvPair in _plotContent.ModifySeriesChildren)
            {
                var index = kvPair.Key;
                if (index >= seriesList.Count)
                {
                    throw new SyvarelException($"Series number {index} exceed the total number of series in this plot.");
                }

                SeriesContentPopulator.PopulateWithContent(seriesList[index], _plot, _chart, _services, kvPair.Value);
            }
        }

        /// <summary>
        /// Keeps the list order and drops each ICS_CompSeries. For [A, comp, B], index 1 resolves
        /// to B.
        /// </summary>
        private IList<ICS_Series> GetAllPrimarySeriesFromList(IList<ICS_Series> seriesList)
        {
            Contract.Requires(seriesList != null);

            var primarySeries = new List<ICS_Series>();

            foreach (var series in seriesList)
            {
                if (!(series is ICS_CompSeries))
                {
                    primarySeries.Add(series);
                }
            }

            return primarySeries;
        }

        private void SetPlotDataMode()
        {
            if (_plotContent.PlotDataMode != null)
            {
                var plotDataModeInfo = _plotContent.PlotDataMode;
                // A custom ticker in the content takes priority: the data mode is stored as given,
                // the plot's benchmarks become that single ticker benchmark, and local index
                // resolution is skipped.
                if( !String.IsNullOrEmpty( plotDataModeInfo.RelativeInfo.CustomTicker ) )
                {
                    _plot.SetDataMode( plotDataModeInfo,false );
                    _plot.SetBenchmarks( new List<BenchmarkIdentifierInfo>{
                                                                                BenchmarkIdentifiersManager.CreateTickerBenchmark( plotDataModeInfo.RelativeInfo.CustomTicker )
                                                                            });
                    return;
                }
                
                var  benchmarkResolutionService = _services.GetServiceOrThrow<IBenchmarkResolutionService>();
                var primaryTicker = _chart.PrimaryTicker;
                
                if( !String.IsNullOrEmpty( primaryTicker ) )
                {
                    // Otherwise "localmarketindex" is resolved for the chart's primary ticker. The
                    // first ID of the first result becomes the relative info's custom ticker.
                    var resolvedBenchmarks = benchmarkResolutionService.ResolveBenchmarks( new List<string>{ "localmarketindex" }, new List<string>{ primaryTicker } );
                    
                    if( resolvedBenchmarks.Any() && resolvedBenchmarks.First().ResolvedIDs.Any() )
                    {
                        var localBM = resolvedBenchmarks.First().ResolvedIDs.First();
                        if( !String.IsNullOrEmpty( localBM ) )
                        {
                            plotDataModeInfo = plotDataModeInfo.With( relativeInfo : plotDataModeInfo.RelativeInfo.With( customTicker : localBM ) );           
                        } 
                    }
                }
                // If the primary ticker is empty or resolution gives no non-empty ID, the data
                // mode is stored unchanged. In every case on this path, the benchmark is the
                // dynamic "localmarketindex" one rather than a fixed ticker.
                _plot.SetDataMode( plotDataModeInfo, false );
                _plot.SetBenchmarks( new List<BenchmarkIdentifierInfo>{
                                                                            BenchmarkIdentifiersManager.CreateDynamicBenchmark( "localmarketindex" )
                                                                        });
            }
        }

        private void PopulateAttributes()
        {
            // Empty attributes leave both the plot and the chart wrapper untouched. Otherwise the
            // same attributes are stored on the plot object and also sent to the chart wrapper
            // under the plot's name.
            if (_plotContent.Attributes.Any())
            {
                _plot.ObjectAttributes.SetUserAttributes(_plotContent.Attributes);
                _services.GetServiceOrThrow<IChartWrapper>().SetAttributes(_plot.Name, SetFlags.SET_NO_FLAGS,
                    _plotContent.Attributes);
            }
        }

        /// <summary>
        /// Wraps the built behavior group in a SeriesGroup bound to the shared State and adds it to
        /// this plot by name. The returned group supplies the series that AddSeriesChildren
        /// populates.
        /// </summary>
        private ICS_SeriesGroup AddingSeriesGroupToPlot(SeriesContent seriesContent)
        {
            var seriesGroup = CreateSeriesBehaviorGroup(seriesContent);
            var newSeries = new SeriesGroup(_state, seriesGroup);
            return _chart.AddSeriesGroup(newSeries, _plot.Name, new List<string>());
        }

        /// <summary>
        /// There are two paths. With an empty Type, a single behavior is assembled from the
        /// content's formulas. Otherwise a library group is cloned and the content's overrides are
        /// applied to the clones.
        /// </summary>
        private SeriesBehaviorGroup CreateSeriesBehaviorGroup(SeriesContent newSeries)
        {
            IcsSeriesXmlParser.DataSourceDimension dateSource;
            // The date source supplies the x label, x attributes and FQL code for every data
            // source built below, so neither path runs without it.
            if (!_seriesLibrary.TryGetDateSource(out dateSource))
            { throw new SyvarelException("Series Library can not be found."); }

            SeriesBehaviorGroup seriesParams;
            if (String.IsNullOrEmpty(newSeries.Type))
            {
                SeriesBehavior seriesBehavior;
                // If the library has no "ICS Series" template, a bare behavior with that name and
                // no data sources is used instead.
                if (!_seriesLibrary.TryGetSeries("ICS Series", out seriesBehavior))
                {
                    seriesBehavior = new SeriesBehavior("ICS Series", string.Empty, Enumerable.Empty<DataSourceReference>());
                }

                var dsReferences = new List<DataSourceReference>();

                // The primary item maps the line category to its value role and the unknown
                // category to the primary Y role.
                var drawStyles = new Dictionary<string, string>
                {
                    {LineDrawStyleCategory.Instance.Type, LineDrawStyleCategory.Instance.ValueDrawStyleRole},
                    {UnknownDrawStyleCategory.Instance.Type, UnknownDrawStyleCategory.Instance.PrimaryYDimensionRole}
                };

                // A missing SupportsFiscalFrequency counts as true, and the same flag is passed to
                // every data source of this series.
                var supportsFiscal = (newSeries.SupportsFiscalFrequency == null)?true:(bool)newSeries.SupportsFiscalFrequency;

                // Name and Formula must not be blank here, because CreateDataSourceReference
                // requires both.
                var primaryItem = CreateDataSourceReference(dateSource,
                    newSeries.Name, newSeries.Formula,
                    newSeries.XAttributes, newSeries.YAttribtues, newSeries.NeedsTicker, supportsFiscal, drawStyles, isPrimary: true,
                    isShownInReportView: true, isReportViewOptional: false);
                dsReferences.Add(primaryItem);

                DataSourceReference ds_item;
                int column = 0;
                // Each data child with a formula gets the next numbered column role. The first
                // becomes the primary Y role plus ".0", the second ".1", and so on. Children
                // without a formula are skipped and do not advance the counter, so the numbers
                // stay contiguous.
                string drawStyleColumn = UnknownDrawStyleCategory.Instance.PrimaryYDimensionRole + ".";

                foreach (var dataContent in newSeries.DataChildren)
                {
                    if (!String.IsNullOrEmpty(dataContent.Formula))
                    {
                        drawStyles = new Dictionary<string, string>
                        {
                            {UnknownDrawStyleCategory.Instance.Type, (drawStyleColumn + column)},
                        };

                        ds_item = CreateDataSourceReference(dateSource,
                            dataContent.Label, dataContent.Formula,
                            new Dictionary<string, string>(),
                            dataContent.Attributes, newSeries.NeedsTicker, supportsFiscal, drawStyles, isPrimary: false,
                            isShownInReportView: true, isReportViewOptional: false);
                        column = column + 1;
                        dsReferences.Add(ds_item);
                    }
                }

                // A color child adds a source in the color role, which is kept out of the report
                // view.
                if (newSeries.ColorChild != null)
                {
                    drawStyles = new Dictionary<string, string>
                    {
                        {UnknownDrawStyleCategory.Instance.Type, UnknownDrawStyleCategory.Instance.ColorRole},
                    };

                    ds_item = CreateDataSourceReference(dateSource,
                        newSeries.ColorChild.Label, newSeries.ColorChild.Formula,
                        new Dictionary<string, string>(),
                        newSeries.ColorChild.Attributes, newSeries.NeedsTicker, supportsFiscal, drawStyles, isPrimary: false,
                        isShownInReportView: false, isReportViewOptional: false);
                    dsReferences.Add(ds_item);
                }

                var sBehavior = seriesBehavior.With(null, newSeries.Name, dsReferences);

                sBehavior.Label = string.Empty;

                // When no library group is used, unset flags default to compare on, and to index,
                // relative and hidden off.
                sBehavior.CanBeCompared = newSeries.Compare ?? true;
                sBehavior.CanBeIndexed = newSeries.Index ?? false;
                sBehavior.CanBeRelative = newSeries.Relative ?? false;
                sBehavior.IsHidden = newSeries.Hide ?? false;

                foreach (var att in newSeries.Attributes)
                {
                    sBehavior.FdsChartAttributes.Add(att);
                }

                // The built behavior is wrapped alone in a group with Id "False Series Group" and
                // the series name as description, so this path always yields exactly one series.
                seriesParams = new SeriesBehaviorGroup("False Series Group", newSeries.Name, new[] {sBehavior});
            }
            else
            {
                // An unknown Type throws rather than falling back to the path with no Type.
                if( !_seriesLibrary.TryGetSeriesGroup(newSeries.Type, out seriesParams) )
                {
                    throw new SyvarelException($"{newSeries.Type} is not a valid series.");
                }

                var list = new List<SeriesBehavior>();
                foreach (var series in seriesParams.Series)
                {
                    // Overrides are written to a DeepClone of each library behavior, and the group
                    // is rebuilt from the clones with the library's Id and description. Attributes
                    // overwrite by key, and unset flags keep the library's values.
                    var seriesClone = SeriesBehavior.DeepClone(series);
                    foreach (var attp in newSeries.Attributes)
                    {
                        seriesClone.FdsChartAttributes[attp.Key] = attp.Value;
                    }

                    seriesClone.CanBeCompared = !(newSeries.Compare.HasValue) ? seriesClone.CanBeCompared : newSeries.Compare.Value;
                    seriesClone.CanBeIndexed = !(newSeries.Index.HasValue) ? seriesClone.CanBeIndexed : newSeries.Index.Value;
                    seriesClone.CanBeRelative = !(newSeries.Relative.HasValue) ? seriesClone.CanBeRelative : newSeries.Relative.Value;
                    seriesClone.IsHidden = !(newSeries.Hide.HasValue) ? seriesClone.IsHidden : newSeries.Hide.Value;
                    list.Add(seriesClone);
                }
                seriesParams = new SeriesBehaviorGroup(seriesParams.Id, seriesParams.Description, list);
            }
            return seriesParams;
        }

        private DataSourceReference CreateDataSourceReference(IcsSeriesXmlParser.DataSourceDimension dateSource
                                                                , string name
                                                                , string fqlFormula
                                                                , IDictionary<string,string> x_attributes
                                                                , IDictionary<string,string> y_attributes
                                                                , bool needsTicker
                                                                , bool supportsFiscal
                                                                , IDictionary<string,string> drawStyle
                                                                , bool isPrimary
                                                                , bool isShownInReportView
                                                                , bool isReportViewOptional )
        {
            Contract.Requires(dateSource != null);
            Contract.Requires(x_attributes != null);
            Contract.Requires(y_attributes != null);
            Contract.Requires(drawStyle != null);
            Contract.Requires(!string.IsNullOrWhiteSpace(fqlFormula));
            Contract.Requires(!string.IsNullOrWhiteSpace(name));

            // The x label comes from the date source and the y label from the series name.
            var x_DataSourceLabel = dateSource.Label;
            var y_DataSourceLabel = new DataSourceLabelInfo( name, false );
            // The merged x attributes include the date source's chart attributes. The same key
            // with different values makes ToDictionary throw ArgumentException.
            x_attributes =  x_attributes.Union( dateSource.ChartAttributes ).ToDictionary( x=>x.Key, x=>x.Value );

            // The default value data format attribute is added to the y_attributes dictionary
            // passed in by the caller.
            y_attributes.Add(Globals.FdsChartDefaultValueDataFormatAttribute);

            var chartInfo = new FdsChartInfo( x_DataSourceLabel, y_DataSourceLabel, x_attributes, y_attributes );
            // The formula is paired with the date source's FQL code and typed Float for values and
            // Date for the x dimension. The real-time and intraday definitions are left empty.
            var dataSource = new DataSourceDescriptor( new DataItemDefinition( name, new FqlDataItemDefinitions( dateSource.Fql.FqlCode, fqlFormula, TimeSpan.MaxValue ), 
                                                                                     RealTimeDataItemDefinitions.Empty, 
                                                                                     IntradayDataItemDefinitions.Empty, 
                                                                                     new DataTypes( DataType.Float, DataType.Date ), 
                                                                                     needsTicker,
                                                                                     supportsFiscal ),
                                                       chartInfo );

            var item = new DataSourceReference( dataSource, isPrimary, isShownInReportView, isReportViewOptional, drawStyle );
            return item;    
        }
    }
}

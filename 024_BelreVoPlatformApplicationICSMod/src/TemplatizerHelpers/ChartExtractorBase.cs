/*
 * Converts a live chart, its application state and its saved chart XML into a template object of
 * type T. Derived classes implement ExtractTemplate; CreateChartDocument re-parses the stored XML
 * and cleans its series, data and properties, and PopulateTemplate attaches that document as Chart
 * and fills in variables, tickers, plots, series, drawing tools and display settings. The
 * wantValidAG flag runs through both steps and picks one of two output forms: XML-escaped formulas
 * wrapped in Var tags plus per-name annotation loops, or plain formula strings with drawing series
 * and data left out. The chart, state and XML are fixed at construction, while many feature
 * helpers record their results into the shared feature collection as PopulateTemplate runs.
 * Virtual hooks let derived extractors swap the template series, alter series behaviors, reshape
 * plots or skip behavior featurizing.
 */
namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;

    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using static BelreVo.Platform.Application.ICS.General.Globals;
    using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
    using BelreVo.Platform.Application.ICS.Model.Axis;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
    using BelreVo.Platform.Application.ICS.Model.ChartReport;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Model.DataDefinition;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Perquency;
    using BelreVo.Platform.Application.ICS.Model.Property;
    using BelreVo.Platform.Application.ICS.Model.Property.Definition;
    using BelreVo.Platform.Application.ICS.Model.Serialization;
    using BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization;
    using BelreVo.Platform.Application.ICS.Model.Serialization.TechnicalIndicatorsFeature;
    using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
    using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
    using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;

    using Newtonsoft.Json;

    using ForEach = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.ForEach;
    using ChartDocument = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.ChartDocument;

    /// <summary>
    /// Base for extractors that build a template of type T; all four constructor arguments must be
    /// non-null, and derived types decide in ExtractTemplate how the document and template are put
    /// together.
    /// </summary>
    public abstract class ChartExtractorBase<T> where T : ChartTemplate
    {
        /// <summary>
        /// Keeps the chart, state, raw chart XML and feature collection for every later extraction
        /// step; the XML is only read in CreateChartDocument, which parses it again on each call.
        /// </summary>
        protected ChartExtractorBase(
            ICS_Chart chart, 
            ICS_State state,
            string xmlIn,
            ChartingFeatureCollection chartingFeatureCollection)
        {
            System.Diagnostics.Contracts.Contract.Requires(chart != null, "null != chart");
            System.Diagnostics.Contracts.Contract.Requires(state != null, "null != state");
            System.Diagnostics.Contracts.Contract.Requires(xmlIn != null, "null != xmlIn");
            System.Diagnostics.Contracts.Contract.Requires(chartingFeatureCollection != null, "null != chartingFeatureCollection");

            this._chart = chart;
            this._state = state;
            this._xmlIn = xmlIn;
            this._chartingFeatureCollection = chartingFeatureCollection;
        }

        /// <summary>
        /// Implemented by derived types; the flag is meant to be passed on to CreateChartDocument
        /// and PopulateTemplate so both produce the same output form.
        /// </summary>
        public abstract T ExtractTemplate(bool wantValidAg);

        /// <summary>
        /// Fills every template section from the chart; chartDoc should come from
        /// CreateChartDocument with the same flag, because the flag also decides the currency
        /// value, the annotation variables and whether varREL_BM is written in GetFdsVariables.
        /// </summary>
        protected virtual void PopulateTemplate(T toPopulate, ChartDocument chartDoc, bool wantValidAG)
        {
            toPopulate.Chart = chartDoc;
            toPopulate.Version = new VersionInfo(6, 9, 0);
            toPopulate.FdsVariables = this.GetFdsVariables(wantValidAG);
            toPopulate.IcsVariables = this.GetIcsVariables();
            toPopulate.ChartType = this._chart.GetChartType();
            toPopulate.EndOfLineLabelMode = this._chart.EndOfLineLabelsMode;
            // Stored as the strings TRUE or FALSE rather than a bool.
            toPopulate.SyncMode = this._chart.GetIsGraphAllMode() ? "TRUE" : "FALSE";

            // These feature helpers are called for their effect on the chart and the shared
            // feature collection; nothing they return is placed on the template directly.
            EnablePrePostTradingFeature.EnablePrePostTradingSerializationHelper(this._chart, this._chartingFeatureCollection);

            AlternatingBackgroundFeature.ExtractFeature(this._chartingFeatureCollection, this._chart);
            // IdLocked is written only when the identifier is locked, so an unlocked chart leaves
            // the option at its default.
            if (this._chart.GetIsIdentifierLocked())
            {
                toPopulate.ICSChartOptions.IdLocked = "TRUE";
            }

            PrimaryYAxisFeature.Extract(this._chart, this._chartingFeatureCollection);
            ChartReportFeature.Extract(this._chart, this._chartingFeatureCollection);

            toPopulate.ICSChartOptions.XAxisInfo = JsonConvert.SerializeObject(this._chart.XAxis.GetSerializationInfo());

            toPopulate.ICSChartOptions.ChartTypeBehaviorKey = this._chart.ChartTypeBehaviorKey;

            // Tickers are read and capped by the serialization limit before the chart is asked
            // whether it accepts identifiers at all.
            IEnumerable<PrimaryTicker> primaryTickers = this.GetPrimaryTickers();
            if(this._chart.CanAcceptIdentifiers)
            {
                // A locked chart that is not in graph-all mode saves only its active tickers;
                // graph-all mode or an unlocked chart saves the whole capped list.
                if (this._chart.GetIsIdentifierLocked() && !this._chart.GetIsGraphAllMode())
                {
                    toPopulate.PrimaryTickers = primaryTickers.Where(tick => tick.IsActive);
                }
                else 
                {
                    toPopulate.PrimaryTickers = primaryTickers;
                }
            }
            else 
            {
                // Charts that cannot take identifiers get an empty list instead of null.
                toPopulate.PrimaryTickers = new List<PrimaryTicker>();
            }

            toPopulate.SeriesDrawingTools = this.GetSeriesDrawingTools();
            toPopulate.CompositeOptions = this.GetAllCompositeOptionsSeries();
            toPopulate.ICSChartOptions.ContextRelativeStartDate = this._chart.StartDate.GetFqlCompliantString();
            toPopulate.ICSChartOptions.ContextRelativeEndDate = this._chart.EndDate.GetFqlCompliantString();

            UserHasHiddenSeriesFeature.ExtractFeature(this._chartingFeatureCollection, this._chart);
            FixedTimeFeature.FixedTimeFeatureSerializationHelper(this._chartingFeatureCollection, this._chart);

            var icsPlots = new List<IcsPlot>();
            // Produces one IcsPlot per chart plot, in the chart's own plot order, through the
            // overridable CreateIcsPlot.
            foreach (var plotObj in this._chart.Plots)
            {
                IcsPlot plot = CreateIcsPlot(plotObj);
                icsPlots.Add(plot);
            }

            IcsPlots plots = new IcsPlots
                {
                    Plots = icsPlots
                };
            toPopulate.ICSChartOptions.IcsPlots = plots;

            // Derived extractors can return false from the hook to leave series behaviors out of
            // the feature collection.
            if (this.ShouldFeaturizeSeriesBehaviors())
            {
                ChartSeriesBehaviorsReconciliationHelper.ChartSeriesBehaviorsSerializationHelper(
                    this._chart,
                    this._chartingFeatureCollection);
            }

            TechnicalIndicatorsFeature.TechinicalIndicatorsSerializationHelper(
                this._chart,
                this._chartingFeatureCollection);

            // The property library supplies both the custom-stats settings and the correlation
            // settings; GetSeriesPropertiesInfo throws if either is null.
            var serPropertyInfo = _state.GetPropertyLibrary().SeriesProperties;

            toPopulate.SeriesPropertiesInfo = this.GetSeriesPropertiesInfo(
                serPropertyInfo.FDSStatsSeriesPropertyInfo,
                serPropertyInfo.CorrelSeriesPropertyInfos);
            toPopulate.FdsStatsState = GetFdsStatsState(
                this._chart.StatsDisplayMode,
                this._chart.LabelPos);
            toPopulate.ICSChartOptions.Frequency = this._chart.Frequency.ResolvedId;

            IntradayFrequencyFeatureReconciliationHelper.IntradayFrequencySerializationHelper(
                this._chartingFeatureCollection,
                this._chart);

            SeriesColorsFeature.ExtractFeature(this._chartingFeatureCollection, this._chart);
            SeriesTransformationsFeature.ExtractFeature(this._chartingFeatureCollection);

            // Runs last and depends only on the chart's price series.
            toPopulate.DrawStyleManagers = GetDrawStyleManagers(this._chart);
        }

        /// <summary>
        /// Hook that defaults to featurizing series behaviors; overriding it to false skips the
        /// behavior reconciliation step in PopulateTemplate.
        /// </summary>
        protected virtual bool ShouldFeaturizeSeriesBehaviors()
        {
            return true;
        }

        /// <summary>
        /// Builds one entry per ICS_PriceSeries in the chart, pairing the series name with its
        /// draw-style state as JSON; any other kind of series gets no entry.
        /// </summary>
        private static DrawStyleManagers GetDrawStyleManagers(ICS_Chart chart)
        {
            var items = new List<DrawStyleManager>();
            foreach (var series in chart.SeriesObjects.OfType<ICS_PriceSeries>())
            {
                var drawStyleManagerInfo = series.GetDrawStyleManagerSerialization();
                var drawStyleManager = new DrawStyleManager
                {
                    DrawStyleManagerJson = JsonConvert.SerializeObject(drawStyleManagerInfo),
                    SeriesName = series.Name
                };

                items.Add(drawStyleManager);
            }

            return new DrawStyleManagers
            {
                DrawStyleManagerItems = items
            };
        }

        /// <summary>
        /// Bundles the chart's stats display mode and label position into the template's stats
        /// state.
        /// </summary>
        protected static AlvatecStatsState GetFdsStatsState(StatsDisplayType type, LabelPosition pos)
        {
            return new AlvatecStatsState
            {
                LabelPosition = pos,
                StatsDisplayType = type
            };
        }

        /// <summary>
        /// Turns a plot into its serialized form with the series grouped by series group. Primary
        /// series that share a group add that group once, so its series appear a single time. A
        /// series without a group is wrapped in its own new stand-alone group, so two ungrouped
        /// series A and B give two one-member groups plus the shared groups of the rest.
        /// </summary>
        protected virtual IcsPlot CreateIcsPlot(ICS_Plot plotObj)
        {
            var icsPlot = new IcsPlot();
            icsPlot.Name = plotObj.Name;
            icsPlot.PlotTitleColorsJson = JsonConvert.SerializeObject(plotObj.TitleColors);
            icsPlot.XAxisInfo = JsonConvert.SerializeObject(plotObj.XAxis.GetSerializationInfo());
            var seriesGroupsOfSeries = new HashSet<ICS_SeriesGroup>();
            foreach(var series in plotObj.GetPrimarySeriesList())
            {
                if(series.SeriesGroup != null)
                {
                    seriesGroupsOfSeries.Add(series.SeriesGroup);
                }
                else 
                {
                    // A new group is made for each ungrouped series, so these groups are never
                    // shared between series.
                    var falseSeriesGroup = new ICS_SeriesGroup("False Series Group", new GroupTechnicalParameterManager(TechnicalParametersDefinition.Empty, this._state.Wrapper));
                    falseSeriesGroup.Add(series);
                    seriesGroupsOfSeries.Add(falseSeriesGroup);
                }
            }

            var groupList = new List<SeriesGroup>(seriesGroupsOfSeries.Count);
            foreach(var seriesGroup in seriesGroupsOfSeries)
            {
                var serializedOutput = new SeriesGroup();
                serializedOutput.Id = seriesGroup.Id;
                // Select is lazy, so CreateIcsSeries runs for each series only when the output is
                // enumerated, not at this point.
                serializedOutput.Series = seriesGroup.Series.Select(series => this.CreateIcsSeries(series));
                groupList.Add(serializedOutput);
            }

            icsPlot.SeriesGroups = groupList;

            return icsPlot;
        }

        /// <summary>
        /// Serializes one series: its name, its start and end dates as JSON, its behavior, optional
        /// valuation-line information and one IcsData entry per data child of the series chosen by
        /// GetTemplateSeries.
        /// </summary>
        protected IcsSeries CreateIcsSeries(ICS_Series seriesObj)
        {
            var icsSeries = new IcsSeries();
            icsSeries.Name = seriesObj.Name;
            icsSeries.StartDate = JsonConvert.SerializeObject(seriesObj.StartDate.Date);
            icsSeries.EndDate = JsonConvert.SerializeObject(seriesObj.EndDate.Date);

            var techParams = seriesObj.TechnicalParametersManager.GetParameterList();

            // The behavior is built without its transformation from the series' technical
            // parameters; derived extractors may then replace it through ApplySeriesBehaviorSwap
            // before it becomes JSON.
            var behavior = ChartSeriesBehaviorsReconciliationHelper.GenerateBehaviorWithoutTransformation(seriesObj.SeriesBehavior, techParams);
            behavior = ApplySeriesBehaviorSwap(behavior);
            icsSeries.SeriesBehaviorJson = JsonConvert.SerializeObject(behavior);

            ValuationLineSeries valuationLineSeries = seriesObj as ValuationLineSeries;

            // Only valuation line series carry auxiliary JSON; for other series the field stays
            // unset.
            if(valuationLineSeries != null)
            {
                icsSeries.AuxilarySeriesInfoJSON = JsonConvert.SerializeObject(valuationLineSeries.GetAuxilarySerializationInfo());
            }

            var datas = new List<IcsData>();
            var templateSeries = this.GetTemplateSeries(seriesObj);
            // Children come from the series returned by GetTemplateSeries, which may differ from
            // seriesObj in derived extractors.
            var objs = templateSeries.GetAllChildrenObjects();
            // The foreach casts each child to ICS_Data, so a child of any other type would throw
            // InvalidCastException.
            foreach (ICS_Data dataObj in objs)
            {
                datas.Add(this.CreateIcsData(dataObj));
            }

            var seriesDatas = new IcsDatas
                {
                    Datas = datas
                };
            icsSeries.IcsDatas = seriesDatas;

            return icsSeries;
        }

        /// <summary>
        /// Hook returning the series whose data children are serialized; the default is the series
        /// itself.
        /// </summary>
        protected virtual ICS_Series GetTemplateSeries(ICS_Series originalSeries)
        {
            return originalSeries;
        }


        /// <summary>
        /// Hook to exchange a series behavior before it is serialized; the default returns it
        /// unchanged.
        /// </summary>
        protected virtual SeriesBehavior ApplySeriesBehaviorSwap(SeriesBehavior original)
        {
            return original;
        }

        

        /// <summary>
        /// Serializes one data object as its X and Y dimensions, its own X-axis settings as JSON
        /// and its data source id.
        /// </summary>
        protected virtual IcsData CreateIcsData(ICS_Data dataObj)
        {
            var icsDims = new IcsDataDimensions()
                {
                    XDimension = this.CreateIcsDataDimension(dataObj.X), 
                    YDimension = this.CreateIcsDataDimension(dataObj.Y)
                };

            var icsData = new IcsData()
                {
                    XAxisInfo = JsonConvert.SerializeObject(dataObj.XAxis.GetSerializationInfo()), 
                    DataDimensions = icsDims,
                    DataSourceDescriptorId = dataObj.GetDataSourceId()
                };
            return icsData;
        }

        /// <summary>
        /// Merges a dimension's user attributes and build attributes into a single key/value list
        /// in which user values take priority. Every user attribute is added in order, and a build
        /// attribute is added only if no user attribute has the same key. If the user side has
        /// color=red and the build side has color=blue and width=2, the result is color=red,
        /// width=2.
        /// </summary>
        protected IcsDataDimensionXmlObj CreateIcsDataDimension(IcsDataDimension dataDimension)
        {
            var attributesStr = dataDimension.ObjectAttributes.GetUserAttributes();
            var buildAttrStr = dataDimension.ObjectAttributes.GetBuildAttributes();
            var includedAttrKeyNames = new HashSet<string>();
            var attributesList = new List<AlvatecChartAttributeXmlObj>();
            foreach (var attr in attributesStr)
            {
                var pair = Attributes.GetAttrAsPair(attr);
                // Keys are recorded only from user attributes, so duplicate keys within the user
                // list are all kept, and duplicate keys within the build list are also all kept
                // unless the user list already has that key.
                includedAttrKeyNames.Add(pair.Key);
                var attribute = new AlvatecChartAttributeXmlObj
                {
                    Key = pair.Key,
                    Value = pair.Value
                };
                attributesList.Add(attribute);
            }
            foreach (var attr in buildAttrStr)
            {
                var pair = Attributes.GetAttrAsPair(attr);
                if (includedAttrKeyNames.Contains(pair.Key)) continue;
                var attribute = new AlvatecChartAttributeXmlObj
                    {
                        Key = pair.Key,
                        Value = pair.Value
                    };
                attributesList.Add(attribute);
            }
           
            var attributes = new AlvatecChartAttributesXmlObj
                {
                    AttributeKeyValuePairs = attributesList
                };

            var dimension = new IcsDataDimensionXmlObj
                {
                    AlvatecChartObjectId = dataDimension.Name, 
                    AlvatecChartAttributes = attributes
                };

            return dimension;
        }

        /// <summary>
        /// Lists composite options only for series that support weightings, returns or both; null
        /// series and series that support neither are skipped, and only the supported field is
        /// filled in on each entry.
        /// </summary>
        protected  IEnumerable<CompositeOptionsSeries> GetAllCompositeOptionsSeries()
        {
            IList<CompositeOptionsSeries> compositeOptionsSeriesList = new List<CompositeOptionsSeries>();

            foreach (var series in this._chart.SeriesObjects)
            {
                if (series == null)
                    continue;
                if (!series.SupportsCompositeWeightings && !series.SupportsCompositeReturns)
                    continue;
                var seriesOptionsObj = new CompositeOptionsSeries
                {
                    Name = series.Name
                };
                if (series.SupportsCompositeWeightings)
                    seriesOptionsObj.CompositeWeightings = series.CompositeWeightings.GetDescription();
                if (series.SupportsCompositeReturns)
                    seriesOptionsObj.CompositeReturns = series.CompositeReturns.GetDescription();
                compositeOptionsSeriesList.Add(seriesOptionsObj);
            }

            return compositeOptionsSeriesList;
        }

        /// <summary>
        /// Collects series-based drawing tools from all non-null series, skipping null drawings and
        /// any tool type whose behavior is ticker-based or not series-based.
        /// </summary>
        protected IEnumerable<SeriesDrawingTool> GetSeriesDrawingTools()
        {
            var toolsList = new List<SeriesDrawingTool>();
            foreach (var series in this._chart.SeriesObjects)
            {
                if (series == null)
                    continue;
                var drawingList = series.GetDrawingTools();
                foreach (var drawing in drawingList)
                {
                    if (drawing == null)
                        continue;
                    var drawingBehavior = DrawingToolBehaviors.GetBehavior(drawing.ToolType);
                    if (drawingBehavior.IsTickerBased || !drawingBehavior.IsSeriesBased)
                        continue;

                    var toolObj = new SeriesDrawingTool
                    {
                        Name = drawing.Name,
                        Parent = drawing.Series,
                        Type = drawing.ToolType.GetDescription(),
                        PlotName = drawing.Parent
                    };
                    // Only point-based drawings record a point, as its string form; other tools
                    // leave Point unset.
                    var pointDrawing = drawing as PointBasedSeriesDrawingData;
                    if (pointDrawing != null)
                    {
                        toolObj.Point = pointDrawing.Point.ToString();
                    }

                    toolsList.Add(toolObj);
                }
            }
            return toolsList;
        }

        /// <summary>
        /// Returns the primary identifiers capped to the configured serialization limit, each
        /// marked with whether it is active.
        /// </summary>
        private IEnumerable<PrimaryTicker> GetPrimaryTickers()
        {
            var maxTickers = this._state.ServiceProvider.GetService<IStaticResourceManager>().ConfigInfo.PrimaryIdentifierSerializationLimit;
            var idents = this._chart.PrimaryIdentifiersState.Identifiers;
            var overLimit = idents.Count();

            // When over the limit the oldest entries are dropped and the last ones kept: with 12
            // identifiers and a limit of 10, Skip(2) keeps identifiers 3 to 12.
            if (overLimit > maxTickers)
            {
                idents = idents.Skip(overLimit - maxTickers);
            }

            // A set makes each active check a lookup instead of a scan; ToList fixes the result at
            // this moment instead of leaving a lazy query over the chart state.
            var fastActives = new HashSet<string>(this._chart.PrimaryIdentifiersState.ActiveIdentifiers);
            return idents.Select(x => new PrimaryTicker { Ticker = x, IsActive = fastActives.Contains(x) }).ToList();
        }

        /// <summary>
        /// Joins plot, series and data variables into one sequence; Union is lazy and drops items
        /// the default equality of IcsVariable treats as equal, so series variables are only built
        /// when the result is enumerated.
        /// </summary>
        protected IEnumerable<IcsVariable> GetIcsVariables()
        {
            IEnumerable<IcsVariable> plotVars = AddPlotsIcsVariables(this._chart.Plots, this._chart.m_mAnnotations);
            IEnumerable<IcsVariable> seriesVars = AddSeriesIcsVariables(
                this._chart.SeriesObjects,
                this._chart.m_mAnnotations,
                this._state,
                this._chartingFeatureCollection);
            IEnumerable<IcsVariable> dataVars = AddDataIcsVariables(this._chart._icsDataObjects);
            return plotVars.Union(seriesVars).Union(dataVars);
        }

        private static IEnumerable<IcsVariable> AddPlotsIcsVariables(
            IEnumerable<ICS_Plot> plotList,
            Dictionary<string, List<ICS_Annotation>> chartAnnotations)
        {
            // One variable per plot, built lazily as the sequence is read.
            return plotList.Select(plot => GetPlotIcsVariables(plot, chartAnnotations));
        }

        /// <summary>
        /// Makes a plot variable from its name and type, with annotations attached only when the
        /// chart annotation map has an entry under the plot name.
        /// </summary>
        protected static IcsVariable GetPlotIcsVariables(
            ICS_Plot plot,
            Dictionary<string, List<ICS_Annotation>> chartAnnotations)
        {
            var icsVar = new IcsVariable
            {
                Id = plot.Name,
                Type = plot.Type
            };
            List<ICS_Annotation> annotList;
            if (chartAnnotations.TryGetValue(plot.Name, out annotList))
            {
                icsVar.Annotations = GetPlotAnnotationList(annotList);
            }

            return icsVar;
        }

        /// <summary>
        /// Emits variables for each data object: a primary data object gives an X variable followed
        /// by a Y variable, and any other data object gives only the Y variable. A primary data
        /// object whose X type is Date has its X variable typed as "Date", while its Y variable
        /// keeps the data's own type.
        /// </summary>
        protected static IEnumerable<IcsVariable> AddDataIcsVariables(IEnumerable<ICS_Data> icsData)
        {
            var serializedOutput = new List<IcsVariable>();
            foreach (var data in icsData)
            {
                
                
                if (data.IsPrimaryData())
                {
                    var typeStr = data.Type;
                    if(data.GetAbsDefinition().Types.X == DataType.Date)
                    {
                        typeStr = "Date";
                    }

                    var xVar = new IcsVariable
                    {
                        Id = data.X.Name,
                        Type = typeStr,
                        Frequency = data.Frequency.ResolvedId,
                        NeedsTicker = data.NeedsTicker
                    };
                    
                    serializedOutput.Add(xVar);
                }
                serializedOutput.Add(ProcessYDimensionOfData(data));
                
            }
            return serializedOutput;
        }

        private static IcsVariable ProcessYDimensionOfData(ICS_Data data)
        {
            var yVar = new IcsVariable
            {
                Id = data.Y.Name,
                Type = data.Type,
                Frequency = data.Frequency.ResolvedId,
                NeedsTicker = data.NeedsTicker
            };
            return yVar;
        }

        /// <summary>
        /// Returns null for series whose names mark them as drawing series, so they yield no
        /// variable; any other series gets a variable filled from its settings, its annotations
        /// when present, and comparison-series details added by the helper.
        /// </summary>
        protected static IcsVariable GetSeriesIcsVariables(
            Dictionary<string, List<ICS_Annotation>> chartAnnotations,
            ICS_Series series,
            ICS_State state, 
            ChartingFeatureCollection chartingFeatureCollection)
        {
            if (DrawingToolsSeriesNamer.IsDrawingName(series.Name))
            {
                return null;
            }
            var icsVar = new IcsVariable
            {
                Id = series.Name,
                Type = series.GetDefaultSeriesInfo().getSeriesId(),
                Frequency = series.Frequency.ResolvedId,
                AutoAxis = series.GetAxisSelectionType(),
                SeriesCompare = series.IsComparable,
                SeriesIndex = series.GetIndex(),
                SeriesRelative = series.GetRelative(),
                SeriesHide = series.GetHide(),
                Ticker = series.GetTicker(),
                Description = series.Description,
                Currency = series.CurrencyResolver.SerializedCurrency,
                DefaultedCurrency = series.CurrencyResolver.IsDefaulted,
                EndOfLineLabels = series.EndOfLineLabelsMode.DisplayedMode,
            };
            List<ICS_Annotation> annotList;
            if (chartAnnotations.TryGetValue(series.Name, out annotList))
            {
                icsVar.Annotations = GetSeriesAnnotationList(annotList);
            }

            ComparisonSeriesTemplatizerHelper.AddCompSeriesIcsVariables(series, icsVar, state, chartingFeatureCollection);

            return icsVar;
        }

        /// <summary>
        /// Builds a variable for each series and drops the nulls from drawing series; the anonymous
        /// pair carries the series along, but only the variable goes into the result.
        /// </summary>
        protected static IEnumerable<IcsVariable> AddSeriesIcsVariables(
            IEnumerable<ICS_Series> seriesList,
            Dictionary<string, List<ICS_Annotation>> chartAnnotations,
            ICS_State state,
            ChartingFeatureCollection chartingFeatureCollection)
        {
            return seriesList.Select(
                series => new
                    {
                        series, 
                        icsVariable = 
                            GetSeriesIcsVariables(
                                chartAnnotations,
                                series,
                                state,
                                chartingFeatureCollection)
                    }).Where(a => a.icsVariable != null).Select(a => a.icsVariable);
        }

        /// <summary>
        /// Series annotations take their marker and text sizes from the index sizes of the selected
        /// annotation.
        /// </summary>
        protected static IEnumerable<Annotation> GetSeriesAnnotationList(IEnumerable<ICS_Annotation> annotations)
        {
            var annotList = new List<Annotation>();

            foreach (var icsAnnot in annotations)
            {
                var annot = new Annotation();
                SetCommonAnnotationValues(icsAnnot, annot);
                annot.AnnotSize = icsAnnot.selectedAnnot.MarkerIndexSize;
                annot.TextSize = icsAnnot.selectedAnnot.TextIndexSize;
                annotList.Add(annot);
            }
            return annotList;
        }

        /// <summary>
        /// Plot annotations use the delta sizes instead of the index sizes that series annotations
        /// use.
        /// </summary>
        protected static IEnumerable<Annotation> GetPlotAnnotationList(IEnumerable<ICS_Annotation> annotations)
        {
            var annotList = new List<Annotation>();

            foreach (var icsAnnot in annotations)
            {
                var annot = new Annotation();
                SetCommonAnnotationValues(icsAnnot, annot);
                annot.AnnotSize = icsAnnot.selectedAnnot.MarkerDeltaSize;
                annot.TextSize = icsAnnot.selectedAnnot.TextDeltaSize;
                annotList.Add(annot);
            }
            return annotList;
        }

        /// <summary>
        /// Copies the annotation name here; the remaining shared fields come from TemplatizerUtils
        /// using the selected annotation.
        /// </summary>
        private static void SetCommonAnnotationValues(ICS_Annotation icsAnnot, Annotation annot)
        {
            annot.AnnotationName = icsAnnot.AnnotName;

            TemplatizerUtils.SetCommonAnnotationValues(icsAnnot.selectedAnnot, annot);
        }

        /// <summary>
        /// Copies the custom-stats settings and the names of enabled stats, then fills in the
        /// correlation mode for each correlation entry. Either argument being null throws
        /// ArgumentNullException.
        /// </summary>
        protected SeriesPropertiesInfo GetSeriesPropertiesInfo(
            FdsStatsSeriesFdsChartPropertyInfo fsspi,
            IEnumerable<CorrelSeriesFdsChartPropertyInfo> cpis)
        {
            if (cpis == null)
            {
                throw new ArgumentNullException(nameof(cpis));
            }

            if (fsspi == null)
            {
                throw new ArgumentNullException(nameof(fsspi));
            }

            var spi = new SeriesPropertiesInfo();
            spi.AlvatecStatsPropertyInfo.ShowCustomStats = fsspi.ShowCustomStats;
            spi.AlvatecStatsPropertyInfo.StatsDecimalPlaces = fsspi.StatsDecimalPlaces;
            spi.AlvatecStatsPropertyInfo.StatsDateFormat = fsspi.StatsDateFormat;
            spi.AlvatecStatsPropertyInfo.ALVATECStats = fsspi.CustomStats.Where(cs => cs.IsStatEnabled).Select(cs => cs.Name).ToArray();

            // Only CORREL and R-SQUARED entries are accepted, and any other name throws
            // NotImplementedException; if a name occurs twice, the later entry's mode wins.
            foreach (var cpi in cpis)
            {
                if (cpi.Name == "CORREL")
                {
                    spi.CorrelationPropertyInfo.CorrelationMode = cpi.CorrelationMode;
                }
                else if (cpi.Name == "R-SQUARED")
                {
                    spi.RSquaredPropertyInfo.CorrelationMode = cpi.CorrelationMode;
                }
                else
                {
                    throw new NotImplementedException();
                }
            }

            return spi;
        }

        /// <summary>
        /// Turns the state's variable list into single-valued string variables, after setting the
        /// currency variable. In valid-AG mode it also appends an annotation list variable for
        /// every non-null series and every plot.
        /// </summary>
        protected IEnumerable<AlvatecVariable> GetFdsVariables(bool wantValidAG)
        {
            IList<AlvatecVariable> fdsVarList = new List<AlvatecVariable>();
           
            IDictionary<string, string> activeVars = this._state.GetVarList();

            // these are lookups used to convert dictionary into serialized values.  its a little more confusing then before since we now 
            // need to serialized multiple values
            activeVars["varCCY"] = wantValidAG ? this._chart.CurrencyResolver.ActiveGraphTemplateCurrency : this._chart.CurrencyResolver.SerializedCurrency;

            // enumerate resolver list which contains variable key and value pairs
            foreach (KeyValuePair<string, string> varKeyPair in activeVars)
            {
                // varREL_BM is written only in valid-AG mode, while varDEFAULT_SAVE and
                // varDEFAULT_TICKER are never written.
                if (!wantValidAG && varKeyPair.Key == "varREL_BM")
                {
                    continue;
                }
                if (varKeyPair.Key == "varDEFAULT_SAVE" || varKeyPair.Key == "varDEFAULT_TICKER")
                {
                    continue;
                }
                var varKey = varKeyPair.Key;
                var varVal = varKeyPair.Value;
                // Each state variable has exactly one value, so MinValues and MaxValues are both
                // 1.
                var fdsVar = new AlvatecVariable
                    {
                        Id = varKey,
                        MaxValues = "1",
                        MinValues = "1",
                        DataType = "String",
                        ReadOnly = false,
                    };
                var currentList = new List<string>();
                currentList.Add(varVal);
                fdsVar.CurrentValues = currentList;
                fdsVarList.Add(fdsVar);
            }

            if (wantValidAG)
            {
                foreach (var s in _chart.SeriesObjects.Where(s => (object)s != null))
                {
                    AddAnnotForAG(fdsVarList, s.Name);
                }

                foreach (var p in _chart.Plots)
                {
                    AddAnnotForAG(fdsVarList, p.Name);
                }
            }

            return fdsVarList;
        }

        /// <summary>
        /// Adds a variable with the id name + "annots" that holds 0 to 100 entries of the form
        /// annotName;___;filter, one per annotation stored under the name; a name with no
        /// annotations still gets the variable with an empty list.
        /// </summary>
        private void AddAnnotForAG(IList<AlvatecVariable> vars, string name)
        {
            List<ICS_Annotation> annots;

            var annotList = new List<string>();
            if (_chart.m_mAnnotations.TryGetValue(name, out annots))
            {
                // The ;___; separator must match what SetAnnotInfoForAG searches for, since that
                // formula splits each entry back into its name and filter at this marker.
                annotList.AddRange(annots.Select(e =>  e.AnnotName + ";___;" + e.selectedAnnot.Filter));
            }

            var fdsVar = new AlvatecVariable
            {
                Id = name + "annots",
                MinValues = "0",
                MaxValues = "100",
                DataType = "String",
                ReadOnly = false,
                CurrentValues = annotList,
            };
            vars.Add(fdsVar);
        }

        /// <summary>
        /// Adds a ForEach loop over the name + "annots" list made by AddAnnotForAG, binding each
        /// entry to #ANNOT# with varID as the symbol. The formula finds the separator, then passes
        /// the name part, a name-prefixed label, varSD, varED and the filter part to the annotation
        /// fragment function. The caller turns ForEaches into a list, passes it in and assigns it
        /// back.
        /// </summary>
        private void SetAnnotInfoForAG(ref List<IcsChartTemplateLib.ForEach> fes, string name)
        {
            var fe = new ForEach();
            fe.List = name + "annots";
            fe.Var = "#ANNOT#";
            fe.Symbol = "varID";
            // need to split incoming #ANNOT# and | them, like in v2 code, in separate Formula NODE
            string str1 = "int x = INSTR(\"#ANNOT#\", \";___;\");", 
                str2 = string.Format("FDSCHART_ANNOTATION_XML_FRAG2(SUBSTRING(\"#ANNOT#\", 0, x-2),\"{0}:\"+SUBSTRING(\"#ANNOT#\", 0, x-2), varSD, varED, SUBSTRING(\"#ANNOT#\", x+4, STRINGLENGTH(\"#ANNOT#\")));", name);

            // The text is XML-escaped before Var tags are added, so that the quotes in the formula
            // are escaped but the tags inserted next are not.
            str2 = System.Security.SecurityElement.Escape(str1 + str2);
            fe.RawFormula = AddVarTagsToFormula(str2);
            fes.Add(fe);
        }

        /// <summary>
        /// Leaves the formula unchanged when the data frequency is Automatic; otherwise every
        /// varFRQ in it becomes the data's resolved frequency id, for example a weekly setting
        /// substitutes its own resolved id in place of varFRQ.
        /// </summary>
        protected static string CustomDataUpdate(string fql, ICS_Data dataObj)
        {
            var dataFreq = dataObj.Frequency;
            if (dataFreq == FrequencySetting.Automatic)
            {
                return fql;
            }
            var idFreqVarDictionary = new Dictionary<string, string> { { "varFRQ", dataFreq.ResolvedId } };
            var idFreqVarTST = new TernarySearchTree<string>(false, idFreqVarDictionary);
            return FqlUtils.ReplaceValues(fql, idFreqVarTST);
        }

        /// <summary>
        /// Wraps every occurrence of each state variable key in a Var element and returns the
        /// result parsed as a formula element. Matching ignores case but the replacement uses the
        /// key's own spelling, so with key varID the text "P(VARID)" becomes "P(&lt;Var
        /// ID='varID'&gt;varID&lt;/Var&gt;)".
        /// </summary>
        protected XmlElement AddVarTagsToFormula(string formula)
        {
            // wrap any important variables in <Var> tag
            var modf = formula;
            foreach (var varId in this._state.GetVarList())
            {
                if (!string.IsNullOrEmpty(varId.Key))
                {
                    var repl = string.Format("<Var ID='{0}'>{0}</Var>", varId.Key);
                    // The key is used as a regular expression pattern, so any characters in it
                    // that have a regex meaning are treated as pattern syntax.
                    modf = System.Text.RegularExpressions.Regex.Replace(
                        modf,
                        varId.Key,
                        repl,
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                }
            }

            var fXml = new XmlDocument();
            // LoadXml throws if the text is not well-formed, which is why every caller escapes the
            // raw formula before calling this.
            fXml.LoadXml(string.Format("<formula>{0}</formula>", modf));
            return fXml.DocumentElement;
        }

        /// <summary>
        /// Parses the stored chart XML into a fresh document and rewrites it for the chosen output
        /// form: it filters series and data, rebuilds properties from the property library, fills
        /// data formulas from the chart's data objects and, in valid-AG mode, adds annotation
        /// loops.
        /// </summary>
        protected ChartDocument CreateChartDocument(bool wantValidAG)
        {
            var chartDoc = IcsParser.Instance.ParseChart(this._xmlIn);

            var cleanedSeries = new List<Series>();
            var cleanedPlots = new List<Plot>();
            foreach (var ser in chartDoc.Series)
            {
                var name = ser.Name;
                // Unnamed series are always dropped, and drawing series are kept only in valid-AG
                // mode.
                if (name != null && (wantValidAG || !DrawingToolsSeriesNamer.IsDrawingName(name)))
                {
                    cleanedSeries.Add(ser);
                }
            }

            if (wantValidAG)
            {
                // Adds the annotation loop only to the first cleaned series whose name matches a
                // chart series with annotations.
                foreach (var s in _chart.SeriesObjects.Where(s => (object)s != null))
                {
                    List<ICS_Annotation> annots;
                    if (_chart.m_mAnnotations.TryGetValue(s.Name, out annots))
                    {
                        foreach (var ser in cleanedSeries)
                        {
                            if (ser.Name == s.Name)
                            {
                                var fes = ser.ForEaches.ToList();
                                SetAnnotInfoForAG(ref fes, s.Name);
                                ser.ForEaches = fes;
                                break;
                            }
                        }
                    }
                }

                // Only named parsed plots can receive annotation loops; chartDoc.Plots itself is
                // not reassigned, so every parsed plot stays in the document.
                foreach (var p in chartDoc.Plots)
                {
                    if (p.Name != null)
                    {
                        if (wantValidAG)
                        {
                            cleanedPlots.Add(p);
                        }
                    }
                }
                // Unlike the series loop there is no break here, so every cleaned plot with a
                // matching name gets an annotation loop.
                foreach (var p in _chart.Plots)
                {
                    List<ICS_Annotation> annots;
                    if (_chart.m_mAnnotations.TryGetValue(p.Name, out annots))
                    {
                        foreach (var plot in cleanedPlots)
                        {
                            if (plot.Name == p.Name)
                            {
                                var fes = plot.ForEaches.ToList();
                                SetAnnotInfoForAG(ref fes, p.Name);
                                plot.ForEaches = fes;
                            }
                        }
                    }
                }
            }
            chartDoc.Series = cleanedSeries;

            var cleanedData = new List<ChartData>();
            foreach (var dat in chartDoc.Data)
            {
                var name = dat.Id;
                // Data follows the same rule as series: unnamed entries are dropped, and drawing
                // data is kept only in valid-AG mode.
                if (name != null && (wantValidAG || !DrawingToolsSeriesNamer.IsDrawingName(name)))
                {
                    cleanedData.Add(dat);
                }
            }
            chartDoc.Data = cleanedData;

            var props = chartDoc.Properties;
            var cleanedProps = new List<AlvatecProperty>();
            // Keeps a property only if it is named, known to the property library and referenced
            // by at least one object in the state; the symbol comes from the property's id type.
            foreach (var prop in props)
            {
                var name = prop.Name;
                if (name != null)
                {
                    var fcp = this._state.GetPropertyLibrary().GetProperty(name);
                    if (fcp != null && this._state.GetPropertyReferenceObjects(fcp).Count > 0)
                    {
                        var formula = fcp.Formula;
                        string symbol;
                        if (fcp.IdType == FdsChartPropertyIdType.PrimaryId)
                        {
                            symbol = "varID";
                        }
                        else if (fcp.IdType == FdsChartPropertyIdType.RelativeId)
                        {
                            symbol = "varREL_BM";
                        }
                        else if (fcp.IdType == FdsChartPropertyIdType.None)
                        {
                            // Properties with no id type get an empty symbol, while CustomId is
                            // used for any id type not listed here.
                            symbol = string.Empty;
                        }
                        else if (fcp.IdType == FdsChartPropertyIdType.SeriesId)
                        {
                            symbol = fcp.Ticker;
                        }
                        else if (fcp.IdType == FdsChartPropertyIdType.NotAFormula)
                        {
                            symbol = @"Not a Formula";
                        }
                        else
                        {
                            symbol = fcp.CustomId;
                        }

                        var prp = new AlvatecProperty();
                        prp.Name = name;
                        prp.Symbol = symbol;
                        // Valid-AG output stores the formula as escaped XML with Var tags;
                        // otherwise trailing semicolons are trimmed, so "ABC;;" becomes "ABC".
                        if (wantValidAG)
                        {
                            formula = System.Security.SecurityElement.Escape(formula);
                            prp.RawFormula = AddVarTagsToFormula(formula);
                        }
                        else
                        {
                            prp.Formula = formula.TrimEnd(';');
                        }

                        cleanedProps.Add(prp);
                    }
                }
            }
            chartDoc.Properties = cleanedProps;

            foreach (var dat in chartDoc.Data)
            {
                // Annotation and drawing data keep their parsed values; for every other entry Di
                // is cleared even when the chart has no data under that id.
                if (!TemplatizerUtils.IsAnnotation(dat.Id) && !DrawingToolsSeriesNamer.IsDrawingName(dat.Id))
                {
                    dat.Di = null;
                    var icsData = this._chart.GetData(dat.Id);
                    if (icsData != null)
                    {
                        dat.Symbol = "varID";

                        if (wantValidAG)
                        {
                            // Valid-AG mode uses the transformed Y formula whatever the id refers
                            // to, escapes it before the frequency substitution and Var tagging,
                            // and leaves its semicolons as they are.
                            var fqlCode = icsData.GetTransformedYFqlCode();
                            fqlCode = System.Security.SecurityElement.Escape(fqlCode);
                            fqlCode = CustomDataUpdate(fqlCode, icsData);
                            dat.RawFormula = AddVarTagsToFormula(fqlCode);
                        }
                        else
                        {
                            var fqlDefs = icsData.GetAbsDefinition().FqlDataItem;
                            string fq = string.Empty;
                            // Technical parameters of the parent series supply the substitution
                            // values, with an empty dictionary when there is no parent; the
                            // transformations feature may add extra values for specially handled
                            // series.
                            var variablesDictionary = icsData.GetSeriesParent() != null ? icsData.GetSeriesParent().TechnicalParametersManager.GetParameterList() : new Dictionary<string, string>();
                            SeriesTransformationsFeature.AddVariblesForSafeDowngradeOfSpecialHandledSeries(dat.Id, variablesDictionary);
                            // The id picks the X or the Y formula; if it matches neither dimension
                            // name, the formula stays an empty string.
                            if (icsData.X.Name == dat.Id)
                            {
                                fq = Utilities.ResolveFqlFAndSubstituteVaribles(variablesDictionary, fqlDefs.X.FqlCode);
                            }
                            else if (icsData.Y.Name == dat.Id)
                            {
                                fq = Utilities.ResolveFqlFAndSubstituteVaribles(variablesDictionary, fqlDefs.Y.FqlCode);
                            }

                            dat.Formula = fq.TrimEnd(';');
                        }
                    }
                }
            }

            // Outside valid-AG mode, application attributes are removed from every series and plot
            // except annotations.
            if (!wantValidAG)
            {
                foreach (var s in chartDoc.Series)
                {
                    if (!TemplatizerUtils.IsAnnotation(s.Name))
                    {
                        s.AppAttributes = null;
                    }
                }
                foreach (var p in chartDoc.Plots)
                {
                    if (!TemplatizerUtils.IsAnnotation(p.Name))
                    {
                        p.AppAttributes = null;
                    }
                }
            }
            
            return chartDoc;
        }

        /// <summary>
        /// Chart read throughout the extraction for series, plots, annotations, identifiers and
        /// settings.
        /// </summary>
        protected readonly ICS_Chart _chart;

        /// <summary>
        /// Application state supplying variables, the property library, configuration and services.
        /// </summary>
        protected readonly ICS_State _state;

        /// <summary>
        /// Raw chart XML that CreateChartDocument parses on every call.
        /// </summary>
        protected readonly string _xmlIn;
        /// <summary>
        /// Shared with the feature helpers, which record their results into it during
        /// PopulateTemplate.
        /// </summary>
        protected ChartingFeatureCollection _chartingFeatureCollection;
    }
}

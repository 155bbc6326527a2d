using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Contains all the BDD's for all tickers in the chart. Also covers all Drawing Tools which are chart scoped.
    /// 
    /// </summary>
    public class DrawingToolBag : IDrawingToolBag
    {
        /// <summary>
        /// Maps an active ticker to the tools drawn for it. The same tool instance can appear under
        /// several tickers when more than one ticker is active.
        /// </summary>
        private IDictionary<String, IList<BaseDrawingData>> _tickerTools;
        /// <summary>
        /// Holds tools with no data association. These are kept apart from _tickerTools and survive
        /// ticker changes.
        /// </summary>
        private IList<BaseDrawingData> _chartScopedTools;
        private DrawingToolsIcsChartWrapper _icsChartWrapper;
        private readonly IChartWrapper _fdsChartWrapper;
        /// <summary>
        /// Re-entrancy guard for UpdateDrawings, which raises chart events that can call back into
        /// it.
        /// </summary>
        private Boolean _updating;

        /// <summary>
        /// Constructs a Drawing Tool Bag (object which holds all drawing tools in a chart)
        /// </summary>
        public DrawingToolBag(IChartWrapper fdsChartWrapper)
        {
            Contract.Requires(fdsChartWrapper != null);
            _tickerTools = new Dictionary<string, IList<BaseDrawingData>>();
            _chartScopedTools = new List<BaseDrawingData>();
            _fdsChartWrapper = fdsChartWrapper;
        }

        /// <summary>
        /// Sets the current chart
        /// </summary>
        /// <param name="icsChartWrapper">chart wrapper</param>
        public void SetIcsChart(DrawingToolsIcsChartWrapper icsChartWrapper)
        {
            Contract.Requires(icsChartWrapper != null);
            _icsChartWrapper = icsChartWrapper;
        }

        /// <summary>
        /// Gets the bag of drawing tools based
        /// </summary>
        public IDictionary<String, IList<BaseDrawingData>> GetDrawingTools()
        {
            // Custom attributes are pulled from the live series first so that the returned data
            // reflects on-chart edits.
            this.UpdateCustomDrawingAttributes();

            
			//set user attributes of all custom drawing tools.(Trend Lines/Shaded areas etc.)
            
            
			var resultBag = new Dictionary<string, IList<BaseDrawingData>>();
            foreach (var pair in _tickerTools)
            {
                var drawingData = new List<BaseDrawingData>();
                foreach (var tool in pair.Value)
                {
                    // Series-based tools whose state is managed by their parent series are left
                    // out, because the parent series persists them.
                    if (DrawingToolBehaviors.GetBehavior(tool.ToolType).IsSeriesBased)
                    {
                        var seriesTool = tool as SeriesDrawingData;
                        if (seriesTool != null && !seriesTool.IsManagedByParentSeries)
                        {
                            drawingData.Add(tool);
                        }
                    }
                    else
                    {
                        drawingData.Add(tool);
                    }
                }
                resultBag.Add(pair.Key, drawingData);
            }

            
            // The chart-scoped list is returned by reference, not copied.
            // AddDrawingToolsForResolvedIds recognises this same key on reload.
            resultBag.Add("notickeraffinity", _chartScopedTools);

            return resultBag;
        }

        /// <summary>
        /// Only tools for the active tickers and chart-scoped tools are refreshed. Tools for
        /// inactive tickers have no series on the chart.
        /// </summary>
        public void UpdateCustomDrawingAttributes()
        {
            foreach (var bdd in GetToolsForActiveTicker())
            {
                UpdateCustomDrawingAttributesHelper(bdd);
            }

            foreach (var bdd in _chartScopedTools)
            {
                UpdateCustomDrawingAttributesHelper(bdd);
            }
        }

        /// <summary>
        /// Removes the DrawingTool from the bag
        /// </summary>
        /// <param name="drawingToolName">the id of the drawing tool to remove. </param>
        public void RemoveDrawingTool(String drawingToolName)
        {
            // Names that do not resolve to a drawing series are ignored, so the bag is not touched
            // for unknown tools.
            var drawingSeries = _icsChartWrapper.Chart.GetSeries(drawingToolName) as DrawingSeries;

            if (drawingSeries == null)
            {
                return;
            }

            // A tool is removed from each active ticker's list that has an entry, and from the
            // chart-scoped list whatever the tickers hold.
            foreach (var ticker in _icsChartWrapper.GetActiveTicker())
            {
                IList<BaseDrawingData> tools;

                if (_tickerTools.TryGetValue(ticker, out tools))
                {
                    var dataToRemove = tools.Where(bdd => bdd.Name == drawingToolName).FirstOrDefault();
                    tools.Remove(dataToRemove);
                }
            }

            var chartScopedDataToRemove = _chartScopedTools.Where(bdd => bdd.Name == drawingToolName).FirstOrDefault();
            _chartScopedTools.Remove(chartScopedDataToRemove);

            // A series text box removes itself. Every other drawing series is removed through its
            // parent plot.
            var series = drawingSeries as SeriesTextBoxSeries;

            if (series != null)
            {
                series.RemoveMyselfFromChart();
            }
            else
            {
                var plot = (ICS_Plot)drawingSeries.Parent;
                _icsChartWrapper.Chart.RemoveSeries(drawingToolName, plot.Name);
            }

            _icsChartWrapper.Chart.RaiseChartEvent(new RefreshALVATECChart());
        }

        public void RemoveAllTickerBasedToolsWithType(DrawingTools tool)
        {
            // A tool type with no data association is handled by clearing every chart-scoped tool,
            // whatever its type.
            if (DrawingToolBehaviors.GetBehavior(tool).DataAssociations == DataAssociationTypes.None)
            {
                foreach (var drawingTool in _chartScopedTools)
                {
                    _icsChartWrapper.Chart.RemoveSeries(drawingTool.Name, drawingTool.Parent);
                }
                _chartScopedTools.Clear();
            }
            else
            {
                var enumerableOfAllSeriesOfToolType = _icsChartWrapper.Chart.GetAllPrimarySeries().OfType<DrawingSeries>().Where(currentSeries => currentSeries.DrawingData.ToolType == tool);
                // The series data is copied into a list before removal so that removing series
                // does not change the sequence being enumerated.
                var dataOfAllSeriesOfToolType = new List<BaseDrawingData>(enumerableOfAllSeriesOfToolType.Select(currentSeries => currentSeries.DrawingData));

                foreach (var ticker in _icsChartWrapper.GetActiveTicker())
                {
                    IList<BaseDrawingData> tools;
                    bool hasEntry = _tickerTools.TryGetValue(ticker, out tools);

                    foreach (var drawingDescriptor in dataOfAllSeriesOfToolType)
                    {
                        if (hasEntry)
                        {
                            tools.Remove(drawingDescriptor);
                        }

                        _icsChartWrapper.Chart.RemoveSeries(drawingDescriptor.Name, drawingDescriptor.Parent);
                    }
                }
            }
        }

        /// <summary>
        /// Just removes all drawing tools from the chart
        /// </summary>
        public void RemoveAllDrawingTools()
        {
            // The list is a snapshot, because RemoveSeries changes the chart's series collection.
            var drawingSeries = new List<DrawingSeries>(_icsChartWrapper.Chart.GetAllPrimarySeries().OfType<DrawingSeries>());

            foreach (var series in drawingSeries)
            {
                String parentName = series.DrawingData.Parent;
                _icsChartWrapper.Chart.RemoveSeries(series.Name, parentName);
            }

            _tickerTools.Clear();
            _chartScopedTools.Clear();
        }

        /// <summary>
        /// Adds a drawing tool to the chart and adds it to the bag
        /// If the drawing tool is added to a ticker that doesn't exist, it will do nothing.
        /// 
        /// </summary>
        public DrawingSeries AddDrawingToolToChart(BaseDrawingData tool, ICS_State stateForCreatingSeries)
        {
            Contract.Requires(tool != null);
            Contract.Requires(stateForCreatingSeries != null);

            var behavior = DrawingToolBehaviors.GetBehavior(tool.ToolType);

            if (behavior == null)
            {
                throw new InvalidOperationException(string.Format("DrawingTool: {0} - Does not have an associated behavior", tool.ToolType.GetDescription()));
            }

            // Mode is not supported so do nothing.
            if (!tool.SupportsMode(_icsChartWrapper.GetMode()) && (behavior.DataAssociations & DataAssociationTypes.Ticker) == DataAssociationTypes.Ticker)
            {
                CreateTickerToolEntry(tool);
                return null;
            }

            if (!tool.SupportsFrequency(_icsChartWrapper.GetRelevantFrequency()))
            {
                return null;
            }

            string plotName = tool.Parent;

            ICS_Plot plot;
            if (!_icsChartWrapper.Chart.TryGetPlot(plotName, out plot))
            {
                AtlasLogger.Error(String.Format("Failed to add drawing because plot '{0}' could not be found", plotName));
                return null;
            }

            var plotSupportsDrawingTools = plot.SupportsDrawingTools();

            if (!plotSupportsDrawingTools)
            {
                return null;
            }

            var seriesBasedTool = tool as SeriesDrawingData;
            var newDrawingSeries = (DrawingSeries)null;

            if (seriesBasedTool != null)
            {                    
                //Add a drawing tool to an existing Series.
                var seriesThatDrawingRefers = _icsChartWrapper.Chart.GetSeries(seriesBasedTool.Series);
                
                if (seriesThatDrawingRefers == null)
                {
                    return null;
                }

                newDrawingSeries = ICS_Factories.CreateSeriesDrawingSeries(stateForCreatingSeries, seriesBasedTool, seriesThatDrawingRefers);

                //A series only supports a single drawing tool of a given type, unless they they are a multi-series tool, which supports adding more than 1, but only 1 per series
                if (newDrawingSeries == null || (newDrawingSeries.SeriesBasedToolType() != SeriesDrawingToolType.MultiSeriesTool && seriesThatDrawingRefers.HasDrawingTool(seriesBasedTool.ToolType.GetDescription())))
                {
                    return null;
                }

                seriesThatDrawingRefers.AddDrawingTool(seriesBasedTool);                    
            }
            else
            {
                newDrawingSeries = ICS_Factories.CreateDrawingSeries(stateForCreatingSeries, tool);

                if (newDrawingSeries != null)
                {
                    //FB 41307 - Drawing Tools will originally be assigned to Y1 via the default value in appset.xml
                    //But in the case that the drawing was added with a specific FCS axis property, the drawing
                    //  needs to have the axis be set based on that value.  SetAxis defines Y1 as 1, Y2 as 2, etc
                    switch (tool.RawFdsChartAxis)
                    {
                        case "Y2":
                            newDrawingSeries.SetAxis(2);
                            break;
                        case "Y3":
                            newDrawingSeries.SetAxis(3);
                            break;
                        case "Y4":
                            newDrawingSeries.SetAxis(4);
                            break;
                        default:
                            newDrawingSeries.SetAxis(1);
                            break;
                    }
                }
            }

            if (newDrawingSeries == null)
            {
                AtlasLogger.Warn("Drawing tool not created");
                return null;
            }

            _icsChartWrapper.Chart.AddSeries(newDrawingSeries);

            // The data objects are deduplicated so that the same ICS_Data is not registered twice
            // on the chart.
            var existingData = new HashSet<ICS_Data>(_icsChartWrapper.Chart._icsDataObjects);

            foreach (var icsData in newDrawingSeries.DataGroup.DataSet)
            {
                if ((icsData != null) && (!existingData.Contains(icsData)))
                {
                    _icsChartWrapper.Chart._icsDataObjects.Add(icsData);
                }
            }

            //Add drawing series to the chart.
            newDrawingSeries.AddMyselfToChart();

            // If the tool is a ticker based tool then add it to the tool bag that way.
            if (newDrawingSeries.IsTickerBasedTool() && (behavior.DataAssociations & DataAssociationTypes.Ticker) == DataAssociationTypes.Ticker)
            {
                CreateTickerToolEntry(tool);
            }
            //Its a chart wide tool.
            else if (behavior.DataAssociations == DataAssociationTypes.None)
            {
                _chartScopedTools.Add(newDrawingSeries.DrawingData);
            }

            // If the tool is a plot based tool then also add it to its plot parent.
            if (newDrawingSeries.IsPlotBasedTool())
            {
                plot.AddChild(newDrawingSeries);

                var childNames = plot.GetChildrenNames(true);
                childNames.Add(newDrawingSeries.Name);
                // The plot's child list is pushed to the chart wrapper, which then includes the
                // new series.
                _fdsChartWrapper.SetChildren(plot.Name, childNames, ChildFlags.CHILD_NO_FLAGS);
            }

            _icsChartWrapper.Chart.RaiseChartEvent(new RefreshALVATECChart());

            //Emit startinteraction event if its a line or rectangle
            if ((tool.ToolType == DrawingTools.Trendlines) || (tool.ToolType == DrawingTools.Rectangle))
            {
                _icsChartWrapper.Chart.RaiseChartEvent(new StartInteractionEventArgs(newDrawingSeries.Name));
            }

            return newDrawingSeries;
        }

        public void AddDrawingToolsForResolvedIds(Dictionary<string, string> resolvedIdsPairs,
                                                   IDictionary<string, IList<BaseDrawingData>> drawingToolEntries,
                                                   ICS_State stateForCreatingSeries)
        {
            Contract.Requires(resolvedIdsPairs != null);
            Contract.Requires(drawingToolEntries != null);
            Contract.Requires(stateForCreatingSeries != null);

            // This sort of synchronizes the drawingTools such that the drawShaded parent references the drawTrendLine
            // Assumes one shaded tool per chart, which is true for current tools
            var drawingDataSet = new DrawingDataSet();

            foreach (var entry in drawingToolEntries)
            {
                // add the entry's tools to get consistent references between drawShaded & drawTrendLine
                foreach (var tool in entry.Value)
                {
                    drawingDataSet.Add(tool);
                }

                string ticker = entry.Key;
                
				IList<BaseDrawingData> tools = entry.Value;

                if (ticker == "notickeraffinity")
                {
                    foreach (var tool in tools)
                    {
                        _chartScopedTools.Add(drawingDataSet.Get(tool));
                    }
                }
                else
                {
                    IList<BaseDrawingData> tis;
                    // resolvedIdsPairs must contain every ticker key other than
                    // "notickeraffinity", or the indexer throws KeyNotFoundException.
                    if (!_tickerTools.TryGetValue(resolvedIdsPairs[ticker], out tis))
                    {
                        tis = _tickerTools[resolvedIdsPairs[ticker]] = new List<BaseDrawingData>();
                    }
                    foreach (var tool in tools)
                    {
                        tis.Add(drawingDataSet.Get(tool));
                    }
                }
            }
			
            // All tools are redrawn once at the end rather than per entry.
            UpdateDrawings(refresh: true, option: _icsChartWrapper.GetMode(), stateForCreatingSeries: stateForCreatingSeries);
        }
        
        /// <summary>
        /// Refreshes the bag of drawing tools (previously we just removed them, but repopulated them).
        /// We should now only remove those on a ticker change, and not do anything on a mode or rescale.
        /// </summary>
        /// <param name="refresh">For modes or rescales, we do not want to refresh</param>
        /// <param name="option">This specifies the mode we are in </param>
        public void UpdateDrawings(bool refresh, int option, ICS_State stateForCreatingSeries)
        {
            // Nested calls return at once. If an exception is thrown before the flag is reset,
            // every later call is skipped.
            if (_updating)
            {
                return;
            }

            _updating = true;

            // Attributes are captured from the current series before those series are removed and
            // recreated.
            UpdateCustomDrawingAttributes();

            // The series are copied to a list because RemoveSeries changes SeriesObjects during
            // the loop.
            foreach (var series in new List<DrawingSeries>(_icsChartWrapper.Chart.SeriesObjects.OfType<DrawingSeries>().Where(x => (x.IsTickerBasedTool()))))
            {
                var seriesBasedDrawingSeries = series as SeriesDrawingSeries;

                if (seriesBasedDrawingSeries == null || !seriesBasedDrawingSeries.GetSeriesDrawingData().IsManagedByParentSeries)
                {
                    _icsChartWrapper.Chart.RemoveSeries(series.Name, series.DrawingData.Parent, false, true, false);
                }
            }

            // This is evaluated lazily. Chart-scoped tools that still have a series are excluded,
            // so they are not drawn twice.
            var notTiedToAnyActiveTicker = _chartScopedTools.Where(d => _icsChartWrapper.Chart.GetSeries(d.Name) == null);
            var toolsForActiveTicker = GetToolsForActiveTicker();

            // Chart-scoped tools are redrawn only when at least one ticker tool exists.
            if (toolsForActiveTicker.Any())
            {
                //Combine chart scoped and ticker scoped tools.
                toolsForActiveTicker = new HashSet<BaseDrawingData>(toolsForActiveTicker.Concat(notTiedToAnyActiveTicker));

                foreach (var data in toolsForActiveTicker)
                {
                    if (data == null || !data.SupportsMode(option) || !data.SupportsFrequency(_icsChartWrapper.GetRelevantFrequency()) || !IsFrequencyCompatibleWithDateType(data))
                    {
                        continue;
                    }

                    DrawingSeries drawingSeries;

                    if (DrawingToolBehaviors.GetBehavior(data.ToolType).IsSeriesBased)
                    {
                        var seriesData = data as SeriesDrawingData;

                        //For now, only display if the series drawing tool perferences are saved in the vtl (where IsManagedByParentSeries is set to false)
                        if (seriesData == null || seriesData.IsManagedByParentSeries)
                        {
                            continue;
                        }

                        var seriesThatDrawingRefers = _icsChartWrapper.Chart.GetSeries(seriesData.Series);

                        if (seriesThatDrawingRefers == null)
                        {
                            continue;
                        }

                        drawingSeries = ICS_Factories.CreateSeriesDrawingSeries(stateForCreatingSeries, seriesData, seriesThatDrawingRefers);

                        seriesThatDrawingRefers.AddDrawingTool(seriesData);
                    }
                    else
                    {
                        drawingSeries = ICS_Factories.CreateDrawingSeries(stateForCreatingSeries, data);
                    }

                    if (drawingSeries == null)
                    {
                        continue;
                    }

                    //Add drawing series to the chart.
                    _icsChartWrapper.Chart.AddSeries(drawingSeries);

                    foreach (ICS_Data icsData in drawingSeries.DataGroup.DataSet)
                    {
                        if (icsData != null)
                        {
                            _icsChartWrapper.Chart._icsDataObjects.Add(icsData);
                        }
                    }

                    drawingSeries.AddMyselfToChart();

                    // If the tool is a plot based tool then also add it to its plot parent.
                    if (drawingSeries.IsPlotBasedTool())
                    {
                        string plotName = drawingSeries.DrawingData.Parent;
                        ICS_Plot plot;
                        if (_icsChartWrapper.Chart.TryGetPlot(plotName, out plot))
                        {
                            plot.AddChild(drawingSeries);

                            var childNames = plot.GetChildrenNames(true);
                            childNames.Add(drawingSeries.Name);
                            _fdsChartWrapper.SetChildren(plot.Name, childNames, ChildFlags.CHILD_NO_FLAGS);
                        }
                    }

                    // The axis is corrected after the series is attached, since placement depends
                    // on its parent.
                    drawingSeries.CorrectAxisPlacementNoTranslate();
                }

                _icsChartWrapper.Chart.RaiseSeriesCollectionUpdated();
                
                if (refresh)
                {
                    _icsChartWrapper.Chart.RaiseChartEvent(new RefreshALVATECChart());
                }
            }

            _updating = false;
        }

        /// <summary>
        /// To support date aware tools we verify that the frequency of the chart matches the type for the tool.
        /// </summary>
        private bool IsFrequencyCompatibleWithDateType(BaseDrawingData data)
        {
            var dateTimeAwareTool = data as IDateTimeAwareTool;
            
            if (dateTimeAwareTool == null)
            {
                return true;
            }

            // Tools that are aware of date and time are shown only when their date type matches a
            // daily or intraday chart. Any other frequency type hides them.
            switch (_icsChartWrapper.GetRelevantFrequency().Type)
            {
                case FrequencyType.Historical:
                    return dateTimeAwareTool.GetDateDataType() == DataType.Date;
                case FrequencyType.Intraday:
                    return dateTimeAwareTool.GetDateDataType() == DataType.DateTime;
            }

            return false;
        }

        private void UpdateCustomDrawingAttributesHelper(BaseDrawingData bdd)
        {
            if (bdd == null)
            {
                return;
            }

            if (!bdd.SupportsCustomAttributes())
            {
                return;
            }
            
            // Only tools that currently have a series on the chart are updated.
            var customAttributeSeries = _icsChartWrapper.Chart.GetSeries(bdd.Name) as DrawingSeries;

            if (customAttributeSeries != null)
            {
                customAttributeSeries.UpdateCustomAttributes();
            }
        }

        private void CreateTickerToolEntry(BaseDrawingData tool)
        {
            foreach (String activeTicker in _icsChartWrapper.GetActiveTicker())
            {
                if (!_tickerTools.ContainsKey(activeTicker))
                {
                    _tickerTools.Add(activeTicker, new List<BaseDrawingData>());
                }
                // Every active ticker gets the same tool instance.
                _tickerTools[activeTicker].Add(tool);
            }
        }

        /// <summary>
        /// Gets the collection of drawing tools based on the current ticker
        /// 
        /// Note that TickerTools doesn't hold any "ChartScoped"
        /// </summary>
        /// <returns>A list of tools currently applied to the tickers</returns>
        private IEnumerable<BaseDrawingData> GetToolsForActiveTicker()
        {
            var activeTickerTools = new DrawingDataSet();

            foreach (var ticker in _icsChartWrapper.GetActiveTicker())
            {
                IList<BaseDrawingData> dataForTicker;

                if (_tickerTools.TryGetValue(ticker, out dataForTicker))
                {
                    dataForTicker.ForEach(drawing => activeTickerTools.Add(drawing));
                }
            }

            // A copy is returned, so callers can enumerate it while the bag changes.
            return activeTickerTools.GetAll();
        }

        /// <summary>
        /// Tracks the drawing data given to it as a HashSet, but each new
        /// added item is inserted/kept in the similar item found in the HashSet.
        /// 
        /// This allows us to keep consistent references between data.
        /// </summary>
        private class DrawingDataSet
        {
            // Note, we must define an IEqualityComparer for this to function properly-or hashing won't work as we want.
            private readonly HashSet<BaseDrawingData> _drawingData = new HashSet<BaseDrawingData>(new DelegateEqualityComparer<BaseDrawingData>((bdd1, bdd2) => bdd1.IsEqualTo(bdd2), bdd => bdd.GetDataId()));

            public void Add(BaseDrawingData data)
            {
                Contract.Requires(data != null);
                
                // The first instance added is kept, and later equal items resolve to it through
                // Get.
                if (_drawingData.Contains(data))
                {
                    return;
                }

                _drawingData.Add(data);
            }

            public IEnumerable<BaseDrawingData> GetAll()
            {
                return new HashSet<BaseDrawingData>(_drawingData);
            }
            
            public BaseDrawingData Get(BaseDrawingData key)
            {
                Contract.Requires(key != null);
                
                // First throws if key was never added. Callers must Add the key before calling
                // Get.
                return _drawingData.First(bdd => bdd.IsEqualTo(key));
            }
        }
    }
}

using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;


namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Drawing tools manager for a particular chart.
    /// </summary>
    /// <seealso cref="BelreVo.Platform.Application.ICS.Model.ModelObject" />
    /// <seealso cref="BelreVo.Platform.Application.ICS.Model.Drawings.IDrawingTools" />
    public class DrawingToolsManager : ModelObject, IDrawingTools
    {
        /// <summary>
        /// Name of the <see cref="ActiveDrawingTools"/> property.
        /// </summary>
        public const string ActiveDrawingToolsPropertyName = "ActiveDrawingTools";

        /// <summary>
        /// Name of the <see cref="IsCrosshairActive"/> property.
        /// </summary>
        public static readonly string IsCrosshairActivePropertyName = DrawingToolsInteractionManager.IsCrosshairActivePropertyName;

        /// <summary>
        /// Interacts with the ICS Chart.
        /// </summary>
        private DrawingToolsIcsChartWrapper _icsChartWrapper;

        /// <summary>
        /// When services and event listeners need to interact with a chart, they
        /// will send information to the drawing tools.
        /// </summary>
        private readonly DrawingToolsInteractionManager _drawingToolsInteractionManager;

        /// <summary>
        /// Stores the drawing tools based on what is managed.
        /// </summary>
        private readonly DrawingToolBag _drawingToolBag;

        /// <summary>
        /// The state.
        /// </summary>
        private readonly ICS_State _state;

        /// <summary>
        /// Gets the active drawing tools.
        /// </summary>
        /// <value>The active drawing tools.</value>
        private readonly BoundCollectionProperty<DrawingTools> _activeDrawingTools;

        /// <summary>
        /// Indicates whether the crosshair drawing tool is active.
        /// </summary>
        private readonly BoundProperty<bool> _isCrosshairActive;

        /// <summary>
        /// Sets a new chart.
        /// </summary>
        /// <param name="chart">The chart.</param>
        public void SetChart(ICS_Chart chart)
        {
            Contract.Requires(chart != null);
            
            // Tools that do not persist across charts are switched off while the old chart is
            // still wired in, before the wrapper is replaced.
            ResetActiveDrawingsForNewChart();
            _icsChartWrapper = DrawingToolsIcsChartWrapper.CreateDrawingToolsIcsChartWrapper(chart);
            _drawingToolsInteractionManager.SetIcsChart(_icsChartWrapper);
            _drawingToolBag.SetIcsChart(_icsChartWrapper);
            // Runs after the new wrapper is given to the bag, so drawings are cleared through the
            // new chart. A new chart never keeps the previous chart's drawings.
            RemoveAllDrawingTools();            
        }

        /// <summary>
        /// Sets the fds chart dirty flag.
        /// </summary>
        public void SetChartDirty()
        {
            // Throws if SetChart has not run yet, because the wrapper is only created there.
            _icsChartWrapper.Chart.SetChartDirty();
        }
        
        /// <summary>
        /// Initializes a new instance of the <see cref="DrawingToolsManager" /> class.
        /// </summary>
        /// <param name="state">The state.</param>
        public DrawingToolsManager(ICS_State state)
        {
            Contract.Requires(state != null);

            _state = state;
            _drawingToolBag = new DrawingToolBag(state.GetChart());
            var settingService = state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>();
            _drawingToolsInteractionManager = new DrawingToolsInteractionManager(state.GetChart(), state.Wrapper, settingService, state);
            // Both properties are bound to the interaction manager, so changes there are passed on
            // through this object's properties.
            _isCrosshairActive = BindProperty<bool>(IsCrosshairActivePropertyName, _drawingToolsInteractionManager);
            _activeDrawingTools = BindCollection<DrawingTools>(ActiveDrawingToolsPropertyName, _drawingToolsInteractionManager);
        }

        /// <summary>
        /// Gets the active drawing tools.
        /// </summary>
        /// <value>The active drawing tools.</value>
        public IEnumerable<DrawingTools> ActiveDrawingTools { get { return _activeDrawingTools; }}

        /// <summary>
        /// Gets a value indicating whether crosshair is active.
        /// </summary>
        /// <value><c>true</c> if crosshair is active; otherwise, <c>false</c>.</value>
        public bool IsCrosshairActive { get { return _isCrosshairActive.Value; }}

        /// <summary>
        /// Gets the active chart tool.
        /// </summary>
        /// <value>The active chart tool.</value>
        private DrawingTools? ActiveChartTool
        {
            get
            {
                return _drawingToolsInteractionManager.ActiveChartTool;
            }
        }

        /// <summary>
        /// Activates the specified drawing tool.
        /// </summary>
        /// <param name="tool">The drawing tool.</param>
        public void ActivateDrawingTool(DrawingTools tool)
        {
            _drawingToolsInteractionManager.ActivateDrawingTool(tool);
        }

        /// <summary>
        /// Deactivates the specified drawing tool.
        /// </summary>
        /// <param name="tool">The drawing tool.</param>
        public void DeactivateDrawingTool(DrawingTools tool)
        {
            _drawingToolsInteractionManager.DeactivateDrawingTool(tool);
        }

        /// <summary>
        /// Deactivates the active tool and zoom.
        /// </summary>
        public void DeactivateActiveToolAndZoom()
        {
            _drawingToolsInteractionManager.DeactivateActiveToolAndZoom();
        }

        /// <summary>
        /// Resets the active drawings for new chart.
        /// </summary>
        private void ResetActiveDrawingsForNewChart()
        {
            // Every enum value is checked; tools that are unsupported or persist across charts
            // keep their current state.
            var toolTypes = Enum.GetValues(typeof(DrawingTools));
            foreach (DrawingTools type in toolTypes)
            {
                var behavior = DrawingToolBehaviors.GetBehavior(type);
                if (behavior.IsSupported && !behavior.IsPersistentAcrossCharts)
                {
                    DeactivateDrawingTool(type);
                }
            }
        }

        /// <summary>
        /// Gets the drawing tools string.
        /// </summary>
        /// <param name="chartingFeatureCollection">The charting feature collection.</param>
        /// <returns>Drawing tool string retrieved from chart.</returns>
        /// <exception cref="JsonSerializationException">If unable to serialize drawing tools for chart.</exception>
        public string GetDrawingToolsString(ChartingFeatureCollection chartingFeatureCollection)
        {
            Contract.Requires(chartingFeatureCollection != null);

            var drawingTools = GetManagedDrawingTools();

            // Dates are reconciled with the charting features before serializing; AddDrawingTools
            // applies the reverse step when loading.
            DrawingToolDateTimeFeatureReconciliationHelper.DrawingToolDateTimeSerializationHelper(chartingFeatureCollection, drawingTools);

            string sJson = DrawingDataJsonConverter.Serialize(drawingTools);

            return sJson;
        }

        /// <summary>
        /// Adds the drawing tools.
        /// </summary>
        /// <param name="json">The drawing data in json format.</param>
        /// <param name="chartingFeatureCollection">The charting feature collection.</param>
        /// <exception cref="System.FormatException">If unable to parse json.</exception>
        /// <exception cref="ArgumentException">If drawings cannot be serviced.</exception>
        public void AddDrawingTools(string json, ChartingFeatureCollection chartingFeatureCollection)
        {
            Contract.Requires(chartingFeatureCollection != null);

            // A null or empty string means the document has no drawings; this is not an error.
            if (string.IsNullOrEmpty(json))
            {
                // Allow no drawing tools
                return;
            }

            IDictionary<string, IList<BaseDrawingData>> drawingDataDictionary;
            try
            {
                drawingDataDictionary = DrawingDataJsonConverter.Deserialize<IDictionary<string, IList<BaseDrawingData>>>(json);
            }
            catch (JsonReaderException)
            {
                throw new FormatException(string.Format("Error parsing drawing tools. Json: '{0}'", json));
            }

            // Resolve the IDs (needs to be done here since we cannot instantiate the model classes while historical document data is still being read)
            IEnumerable<string> rejectableSecurities;
            // "notickeraffinity" is a reserved key for drawings not tied to any security; it is
            // compared without case and not sent for resolution.
            IEnumerable<string> idsToResolve = drawingDataDictionary.Keys
                .Where(s => !s.Equals("notickeraffinity", StringComparison.InvariantCultureIgnoreCase));

            var ids = _state.ServiceProvider.GetServiceOrThrow<IWidgetResolution>()
                .PerformWidgetResolve(idsToResolve, true, out rejectableSecurities).ToList();
            var rejectedSecurities = rejectableSecurities.ToList();

            // Prepare the complete dictionary from original id as key to resolved id as value
            var idMap = new Dictionary<string, string>
                            {
                                { string.Empty, string.Empty }, 
                                { "notickeraffinity", "notickeraffinity" }
                            };
            
            // Relies on the resolver returning the resolved ids in the same order and number as
            // the rejectable securities; ids[i] is paired with rejectedSecurities[i].
            for (int i = 0; i < rejectedSecurities.Count; i++)
            {
                idMap[rejectedSecurities[i]] = ids[i];
            }
                
            // Deserialize the DateTime values from the ChartingFeature
            DrawingToolDateTimeFeatureReconciliationHelper.DrawingToolDateTimeDeserializationHelper(chartingFeatureCollection, drawingDataDictionary);

            _drawingToolBag.AddDrawingToolsForResolvedIds(idMap, drawingDataDictionary, _state);
        }

        /// <summary>
        /// Handle a Pick Point event.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="xCoord">X coordinate.</param>
        /// <param name="yCoord">Y coordinate.</param>
        /// <param name="yAxisNum">The y-axis number.</param>
        public void HandlePickPointEvent(string plotName, double xCoord, double yCoord, string yAxisNum)
        {
            // The host time zone is read on every event, so a change in settings takes effect on
            // the next pick.
            var currentChartTimezone = _state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            _drawingToolsInteractionManager.HandlePickPointEvent(plotName, xCoord, yCoord, yAxisNum, _drawingToolBag, _state, currentChartTimezone);
        }

        /// <summary>
        /// Handle a Trend Required event.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="data">The data pertaining to the toggle event.</param>
        /// <param name="yAxisNum">The y-axis number.</param>
        public void HandleTrendEvent(string plotName, string seriesName, string data, string yAxisNum)
        {
            var currentChartTimezone = _state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            _drawingToolsInteractionManager.HandleTrendEvent(plotName, seriesName, data, yAxisNum, _drawingToolBag, _state, currentChartTimezone);
        }

        /// <summary>
        /// Handle an Axis Changed event.
        /// </summary>
        /// <param name="series">The series.</param>
        /// <param name="oldAxis">The old axis.</param>
        /// <param name="newAxis">The new axis.</param>
        public void HandleAxisChangedEvent(string series, string oldAxis, string newAxis)
        {
            _drawingToolsInteractionManager.HandleAxisChangedEvent(series, oldAxis, newAxis);
        }

        /// <summary>
        /// Update the drawings managed by the drawing tools manager.
        /// </summary>
        public void UpdateDrawings()
        {
            UpdateDrawings(false);
        }

        /// <summary>
        /// Update the drawings managed by the drawing tools manager.
        /// </summary>
        /// <param name="refresh">if set to <c>true</c> [refresh].</param>
        public void UpdateDrawings(bool refresh)
        {
            // Throws if SetChart has not run yet, because the mode comes from the wrapper.
            _drawingToolBag.UpdateDrawings(refresh, _icsChartWrapper.GetMode(), _state);
        }

        /// <summary>
        /// Handle a Pick event.
        /// </summary>
        /// <param name="daData">The data.</param>
        /// <param name="plotName">The plot name.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <returns><c>true</c> if pick event may continue, <c>false</c> otherwise.</returns>
        public bool HandlePickEvent(IList<string> daData, string plotName, string seriesName)
        {
            return _drawingToolsInteractionManager.HandlePickEvent(daData, plotName, seriesName, _drawingToolBag, _state);
        }

        /// <summary>
        /// Handles the chart event.
        /// When the user hits the stop drawing key during a trend line drawing
        /// operation. We need to kill the current trend line operation
        /// </summary>
        public void HandleKeyUp()
        {
            _drawingToolsInteractionManager.HandleKeyUp();
        }

        /// <summary>
        /// Gets the managed drawing tools.
        /// </summary>
        /// <remarks>
        /// Useful for serialization of the drawing tools.
        /// </remarks>
        /// <returns>The drawing tools data managed by this drawing tool chart.</returns>
        public IDictionary<string, IList<BaseDrawingData>> GetManagedDrawingTools()
        {
            return _drawingToolBag.GetDrawingTools();
        }

        /// <summary>
        /// Removes all drawing tools.
        /// </summary>
        public void RemoveAllDrawingTools()
        {
            _drawingToolBag.RemoveAllDrawingTools();
        }

        /// <summary>
        /// Determines whether the given drawing tool is active and drawable
        /// </summary>
        public bool IsDrawingToolActive(DrawingTools tool)
        {
            return _drawingToolsInteractionManager.IsDrawingToolActive(tool);
        }

        /// <summary>
        /// Updates the custom drawing attributes.
        /// </summary>
        public void UpdateCustomDrawingAttributes()
        {
            _drawingToolBag.UpdateCustomDrawingAttributes();
        }

        /// <summary>
        /// Removes the drawing tool.
        /// </summary>
        /// <param name="drawingToolName">The drawing tool's unique data name in the charting document.</param>
        public void RemoveDrawingTool(string drawingToolName)
        {
            _drawingToolBag.RemoveDrawingTool(drawingToolName);
        }

        /// <summary>
        /// Removes all ticker based tools with type.
        /// </summary>
        /// <param name="tool">The tool.</param>
        public void RemoveAllTickerBasedToolsWithType(DrawingTools tool)
        {
            _drawingToolBag.RemoveAllTickerBasedToolsWithType(tool);
        }

        /// <summary>
        /// Toggles the state of the stretch.
        /// </summary>
        /// <param name="seriesName">Name of the series.</param>
        public void ToggleStretchDrawingTool(string seriesName)
        {
            // Only two-point drawing series can be stretched; other series, or a name that is not
            // found, are ignored.
            var twoPointDrawingSeries = _icsChartWrapper.Chart.GetSeries(seriesName) as TwoPointDrawingSeries;
            if (twoPointDrawingSeries != null)
            {
                twoPointDrawingSeries.ToggleExtended();
            }
        }

        /// <summary>
        /// Adds the specified drawing tool to the chart.
        /// </summary>
        /// <param name="tool">The tool.</param>
        /// <returns>The drawing series instance that was created for the drawing tool.</returns>
        public DrawingSeries AddDrawingToolToChart(BaseDrawingData tool)
        {
            return _drawingToolBag.AddDrawingToolToChart(tool, _state);            
        }

        /// <summary>
        /// Handles the cancel mode event.
        /// </summary>
        /// <param name="args">The <see cref="CancelModeEventArgs" /> instance containing the event data.</param>
        public void HandleCancelModeEvent(CancelModeEventArgs args)
        {
            _drawingToolsInteractionManager.HandleCancelModeEvent(args);
        }

        #region IDrawingTools

        public void ApplyFdsChartEvent<T>(T evtArgs) where T : EventArgs
        {
            _drawingToolsInteractionManager.ApplyFdsChartEvent(evtArgs);
        }

        public bool HasActiveTool()
        {
            return ActiveChartTool.HasValue;
        }
        #endregion
    }
}

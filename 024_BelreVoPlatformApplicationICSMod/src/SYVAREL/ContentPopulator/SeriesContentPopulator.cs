/*
 * Applies one SeriesContent to an existing series on a chart plot. PopulateWithContent creates a
 * populator that is used once and runs its steps in a fixed order: user attributes, color setting
 * or threshold, frequency, annotations, drawing tools, axis and draw style. Optional values are
 * applied only when set, except the color threshold, which is written whenever there is no color
 * child. Annotation names are matched against the static resource manager's friendly list. Drawing
 * tools are built through DrawingToolFactory and registered with the chart's drawing tools
 * manager.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator
{
    internal class SeriesContentPopulator
    {
        private readonly SeriesContent _seriesContent;
        private readonly ICS_Series _series;
        private readonly ICS_Plot _plot;
        private readonly ICS_Chart _chart;
        private readonly IServiceProvider _services;

        private SeriesContentPopulator(ICS_Series series, ICS_Plot plot, ICS_Chart chart, IServiceProvider services, SeriesContent seriesContent)
        {
            _seriesContent = seriesContent;
            _series = series;
            _plot = plot;
            _chart = chart;
            _services = services;
        }

        public static void PopulateWithContent(ICS_Series series, ICS_Plot plot, ICS_Chart chart, IServiceProvider services, SeriesContent seriesContent)
        {
            Contract.Requires(series != null);
            Contract.Requires(plot != null);
            Contract.Requires(chart != null);
            Contract.Requires(services != null);
            Contract.Requires(seriesContent != null);

            var seriesContentPopulator = new SeriesContentPopulator(series, plot, chart, services, seriesContent);
            seriesContentPopulator.PopulateSerieContent();
        }

        private void PopulateSerieContent()
        {
            PopulateAttributes();
            // With a color child, the series gets the legacy up/down color setting. Otherwise
            // ColorThreshould is copied over whatever its value.
            if (_seriesContent.ColorChild != null)
            {
                _series.ColorSetting = new LegacyUpDownColorSetting();
            }
            else
            {
                _series.ColorThreshold = _seriesContent.ColorThreshould;
            }
            if (_seriesContent.Frequency != null)
            {
                _series.UpdateIndividualFrequency(_seriesContent.Frequency);
            }
            PopulateAnnoations();
            PopulateDrawingTools();

            if (_seriesContent.AxisType != null)
            {
                // AxisType is cast to the AxisType enum, and the axis is changed through the chart
                // by series name.
                _chart.ChangeAxis(_series.Name, (AxisType)_seriesContent.AxisType);
            }

            if (_seriesContent.DrawStyle != null)
            {
                _series.ChangeDrawStyle(_seriesContent.DrawStyle);
            }
        }

        private void PopulateAttributes()
        {
            if (_seriesContent.Attributes.Any())
            {
                _series.ObjectAttributes.SetUserAttributes(_seriesContent.Attributes);
                _services.GetServiceOrThrow<IChartWrapper>().SetAttributes(_series.Name, SetFlags.SET_NO_FLAGS,
                    _seriesContent.Attributes);
            }
        }

        private void PopulateAnnoations()
        {
            if( _seriesContent.Annotations.Any() )
            {
                var staticResourceManager = _services.GetServiceOrThrow<IStaticResourceManager>();

                // Keys are converted to int? so that a failed FirstOrDefault returns a default
                // pair whose Key is null rather than 0. The HasValue check below can then detect a
                // miss, while a real index 0 still counts as a match.
                var annotationDic = staticResourceManager.AnnotationList.toFriendly.Select(t => new KeyValuePair<int?,string>(t.Key,t.Value)).ToDictionary(t => t.Key, t => t.Value);
                 foreach (var annot in _seriesContent.Annotations)
	             {
                     // Matching ignores case. If several friendly names differ only in case, the
                     // first one enumerated wins.
                     int? matchIndex = annotationDic.FirstOrDefault( e => e.Value.Equals( annot, StringComparison.OrdinalIgnoreCase ) ).Key;

                     if( !matchIndex.HasValue )
                     {
                         // An unknown annotation throws after the earlier annotations in the list
                         // have already been added to the chart.
                         throw new SyvarelException( $"Annotation {annot} could not be found.");
                     } 

                     var annotation = new SelectedAnnotation(matchIndex.Value, new List<string>(),staticResourceManager);
                     
                     _chart.AddAnnotation(annotation, _series.Name);
	             }
            }
        }

        private void PopulateDrawingTools()
        {
            if( _seriesContent.DrawingTools.Any() )
            {
                var seriesName= _series.Name;
                var plotName = _plot.Name;
                foreach (var drawingTool in _seriesContent.DrawingTools)
                {
                    // Each tool gets series data tied to this plot and series with Float data. Its
                    // attributes are converted to a list and attached before the tool is added.
                    var seriesData = DrawingToolFactory.CreateSeriesDataFromToolAndChartData(drawingTool.ToolType, plotName, seriesName, DataType.Float);
                    seriesData.ExtraAttributes = Attributes.GetAttrsAsList( drawingTool.Attributes );
                    _chart.GetDrawingToolsManager().AddDrawingToolToChart(seriesData);
                }
            }
        }
    }
}

using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Links drawing tools to the series that back them on a chart.
    /// </summary>
    public interface IDrawingToolBag
    {
        /// <summary>
        /// Creates a series for the given drawing tool.  It will create the series based off of the properties of the drawing tool.
        /// The series will be stored in the series library and will be removed upon all drawing tools being removed.
        /// 
        /// The 'stateForCreatingSeries' parameter is only required on the creation of the series.  When converting from xml and json, the Script or FormulatString will be
        /// used to construct the appropriate series.
        /// </summary>
        DrawingSeries AddDrawingToolToChart(BaseDrawingData tool, ICS_State stateForCreatingSeries);
    }

    /// <summary>
    /// Chart-level management of drawing tools: serialization, activation and event routing.
    /// </summary>
    public interface IDrawingTools
    {
        /// <summary>
        /// Serializes all drawing tools on the chart to a string; AddDrawingTools reads that form
        /// back.
        /// </summary>
        String GetDrawingToolsString(ChartingFeatureCollection chartingFeatureCollection);

        void AddDrawingTools(String json, ChartingFeatureCollection chartingFeatureCollection);

        void RemoveAllDrawingTools();

        void UpdateDrawings();

        void ActivateDrawingTool(DrawingTools tool);

        void DeactivateDrawingTool(DrawingTools tool);

        /// <summary>
        /// Returns true if the indicated drawing tool is active, meaning it is in draw mode.
        /// </summary>
        Boolean IsDrawingToolActive(DrawingTools tool);

        /// <summary>
        /// Routes a chart event to the drawing tools. T is limited to EventArgs types.
        /// </summary>
        void ApplyFdsChartEvent<T>(T evtArgs) where T : EventArgs;

        Boolean HasActiveTool();
    }
}

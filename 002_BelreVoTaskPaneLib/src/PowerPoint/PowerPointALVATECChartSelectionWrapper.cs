using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Interop.ALVATECChart;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Office.PowerPoint;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    /// <summary>
    /// Wrapper class for operations performed on ALVATECChart object within PowerPoint
    /// </summary>
    public class PowerPointALVATECChartSelectionWrapper : AlvatecChartSelectionWrapper
    {
        /// <summary>
        /// Kept so that ActivateAlvatecChart can activate the same OLE object that was resolved in
        /// the constructor.
        /// </summary>
        private readonly OLEFormat _format;

        /// <summary>
        /// Constructor takes ActiveGraphSelection which holds all pertinent values of the currently selected ALVATECChart.
        /// </summary>
        /// <param name="activeGraphSelection"></param>
        public PowerPointALVATECChartSelectionWrapper(ActiveGraphSelection activeGraphSelection)
        {
            _activeGraphSelection = activeGraphSelection;

            _format = activeGraphSelection.AGShape.OLEFormat;
            var obj = _format.Object;
            // Null if the OLE object is not a ALVATECChart; the format is still kept.
            AlvatecChartObject = obj as ALVATECChart;
        }

        /// <summary>
        /// Activates the ALVATECChart, assumes there is a current ALVATECChart selected. Activating a selected ALVATECChart within PowerPoint
        /// doesn't move the canvas to show you the entire ALVATECChart, but it allows you to make changes in the place.
        /// </summary>
        public override void ActivateAlvatecChart()
        {
            try
            {
                if (_format == null)
                    return;

                _format.Activate();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Launches the annotation tab
        /// </summary>
        public override void LaunchAnnotationTab()
        {
            PerformChartAction("Graph.AnnotateAgFromCoiEvent");
        }

        /// <summary>
        /// Launches the edit tab
        /// </summary>
        public override void LaunchEditTab()
        {
            PerformChartAction("Graph.EditAgFromCoiEvent");
        }

        /// <summary>
        /// Launches the format window
        /// </summary>
        public override void LaunchFormatter()
        {
            PerformChartAction("Graph.FormatAgFromCoiEvent");
        }

        /// <summary>
        /// Refreshes current ALVATECChart
        /// </summary>
        public override void RefreshChart()
        {
            PerformChartAction("Graph.RefreshAgFromCoiEvent");
        }

        private void PerformChartAction(string actionID)
        {
            try
            {
                var coiEvent = new CoiEventImplClass() as ICoiEvent;
                if (coiEvent != null)
                {
                    coiEvent.ActionID = actionID;
                    // The target chart is identified by shape name and slide id, so renaming the
                    // shape between selection and action misses it.
                    coiEvent.SetProperty("SHAPENAME", _activeGraphSelection.AGShape.Name);
                    coiEvent.SetProperty("SLIDEID", _activeGraphSelection.SlideID);

                    Globals.CoiDirector.PostCoiEvent(coiEvent);
                }
                // Logged even when the event could not be created, because the log line sits
                // outside the null check.
                TPLogger.LogSidebarEvent(actionID + " performed on ALVATECChart");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
    }
}

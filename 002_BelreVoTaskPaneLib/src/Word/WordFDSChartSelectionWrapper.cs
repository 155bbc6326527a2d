/*
 * Lets a chart selected in Word be driven through the Excel FdsChartSelectionWrapper base class.
 * The constructor keeps the selection and its OLE format and exposes the embedded object as
 * FdsChartObject. ActivateFdsChart activates the OLE object. The Launch and Refresh overrides each
 * post a CoiEvent through Globals.CoiDirector, carrying an action ID and the data needed to locate
 * the chart. Errors are logged.
 */
using Microsoft.Office.Interop.Word;

namespace BelreVo.TaskPane.Lib.Word
{
    public class WordFDSChartSelectionWrapper : Excel.FdsChartSelectionWrapper
    {
        private readonly OLEFormat _format;
        private readonly Utilities.Office.Word.ActiveGraphSelection _activeGraphSelection;

        public WordFDSChartSelectionWrapper(Utilities.Office.Word.ActiveGraphSelection activeGraphSelection)
        {
            _activeGraphSelection = activeGraphSelection;
            
            _format = activeGraphSelection.Format;
            // Because of 'as', FdsChartObject is null when the OLE object is not an FDSChart.
            FdsChartObject = _format.Object as Interop.FDSChart.FDSChart;
        }

        public override void ActivateFdsChart()
        {
            try
            {
                if (_format == null) return;
                _format.Activate();
            }
            catch (System.Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override void LaunchAnnotationTab()
        {
            PerformChartAction("Graph.AnnotateAgFromCoiEvent");
        }

        public override void LaunchEditTab()
        {
            PerformChartAction("Graph.EditAgFromCoiEvent");
        }

        public override void LaunchFormatter()
        {
            PerformChartAction("Graph.FormatAgFromCoiEvent");
        }

        public override void RefreshChart()
        {
            PerformChartAction("Graph.RefreshAgFromCoiEvent");
        }

        /// <summary>
        /// Every exception is logged and swallowed, so the Launch and Refresh overrides do not
        /// throw.
        /// </summary>
        private void PerformChartAction(string actionID)
        {
            try
            {
                var coiEvent = new Interop.CoiEvent.CoiEventImplClass() as Interop.CoiDirector.ICoiEvent;
                coiEvent.ActionID = actionID;

                var start = _activeGraphSelection.Range.Start;
                var end = _activeGraphSelection.Range.End;
                
                if (coiEvent != null)
                {
                    // Inline charts are identified by their character range and floating ones by
                    // shape name. INLINE records which of the two was sent.
                    if (_activeGraphSelection.Inline)
                    {
                        coiEvent.SetProperty("RANGESTART", start);
                        coiEvent.SetProperty("RANGEEND", end);
                    }
                    else
                    {
                        coiEvent.SetProperty("SHAPENAME", _activeGraphSelection.Name);
                    }

                    coiEvent.SetProperty("INLINE", _activeGraphSelection.Inline);

                    Globals.CoiDirector.PostCoiEvent(coiEvent);
                }

                TPLogger.LogSidebarEvent(actionID + " performed on FDSChart");
            }
            catch (System.Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}

/*
 * Wraps a selected Excel OLE object that hosts an FDSChart so the task pane can act on that chart.
 * The constructor checks the selection and keeps the OLE object for activation. The launch and
 * refresh methods only dispatch named Coi actions and do not use the stored object.
 */
namespace BelreVo.TaskPane.Lib.Excel
{
    using System;

    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Office.Excel;

    public class ExcelFDSChartSelectionWrapper : FdsChartSelectionWrapper
    {
        private readonly Microsoft.Office.Interop.Excel.OLEObject _oleObject;

        /// <summary>
        /// Throws ArgumentNullException for a null selection and ArgumentException when no FDSChart
        /// or no OLEObject can be obtained, so a constructed instance always holds both.
        /// </summary>
        public ExcelFDSChartSelectionWrapper(ExcelSelectionInfoOleObject excelSelectionInfoOleObject)
        {
            if (excelSelectionInfoOleObject == null)
            {
                throw new ArgumentNullException("excelSelectionInfoOleObject");
            }

            FdsChartObject = excelSelectionInfoOleObject.GetActiveGraph() as Interop.FDSChart.FDSChart;
            if (FdsChartObject == null)
            {
                throw new ArgumentException("ExcelSelectionInfoOleObject does not contain an FDSChart");
            }

            _oleObject = excelSelectionInfoOleObject.SelectedObject as Microsoft.Office.Interop.Excel.OLEObject;
            if (_oleObject == null)
            {
                throw new ArgumentException("Cannot get OLEObject from ExcelSelectionInfoOleObject");
            }
        }

        public override void ActivateFdsChart()
        {
            try
            {
                if (_oleObject == null)
                {
                    return;
                }

                // An activation failure is logged, not rethrown.
                _oleObject.Activate();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override void LaunchAnnotationTab()
        {
            // Each of these methods only runs the named Coi action and does not touch the OLE
            // object.
            Coi.ExecuteCoiAction("Graph.EditAnnotationsOnline");
        }

        public override void LaunchEditTab()
        {
            Coi.ExecuteCoiAction("Graph.APWEditAGOnline");
        }

        public override void LaunchFormatter()
        {
            Coi.ExecuteCoiAction("Graph.FormatAG");
        }

        public override void RefreshChart()
        {
            Coi.ExecuteCoiAction("Graph.APWUpdateAG");
        }
    }
}

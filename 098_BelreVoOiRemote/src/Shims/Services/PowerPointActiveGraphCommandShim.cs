/*
 * Runs an ActiveGraph command in PowerPoint against the chart selected in the active window.
 * ProcessCommand needs an active presentation and an active slide. It then finds the first
 * selected shape that is an embedded OLE object with the chart control ProgID prefix, and passes
 * that control's object and the options to ActiveGraphCommandExecutor. Unlike the Excel version,
 * target fields in the options aren't used to locate the chart.
 */
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Shims.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using System;

namespace BelreVo.OiRemote.Shims.Services
{
    public partial class PowerPointActiveGraphCommandShim : IActiveGraphCommandShim
    {
        private readonly IPowerPointApplicationWrapper _pptWrapper;

        private readonly Application _powerPointApp;

        public PowerPointActiveGraphCommandShim(IPowerPointApplicationWrapper pptWrapper, Application powerPointApp)
        {
            _pptWrapper = pptWrapper ?? throw new ArgumentNullException(nameof(pptWrapper));
            _powerPointApp = powerPointApp ?? throw new ArgumentNullException(nameof(powerPointApp));
        }

        public string ProcessCommand(ActiveGraphCommandOptions options)
        {
            if (!_pptWrapper.HasActivePresentation)
            {
                throw new PowerPointNoActivePresentationException();
            }
            if (!_pptWrapper.HasActiveSlide)
            {
                throw new PowerPointNoActiveSlideException(
                    "Could not process ActiveGraph command because there is no active slide selected.");
            }

            object chart = GetSelectedFdsChart();
            return ActiveGraphCommandExecutor.ExecuteCommand(chart, options);
        }

        private object GetSelectedFdsChart()
        {
            Microsoft.Office.Interop.PowerPoint.ShapeRange selection;
            try
            {
                // Any exception from reading the current selection is reported as nothing being
                // selected.
                selection = _powerPointApp.ActiveWindow.Selection.ShapeRange;
            }
            catch (Exception)
            {
                throw new InvalidArgumentPrimitiveException(
                    "No shape is currently selected in PowerPoint.");
            }

            // Shapes are scanned in selection order and the first match wins, so with several
            // charts selected only the first is used; non-OLE shapes are skipped.
            foreach (Shape shape in selection)
            {
                if (shape.Type == MsoShapeType.msoEmbeddedOLEObject)
                {
                    if (shape.OLEFormat?.ProgID?.StartsWith("FDSCHART.FDSChartCtrl") == true)
                    {
                        return shape.OLEFormat.Object;
                    }
                }
            }

            throw new InvalidArgumentPrimitiveException(
                "No FDSChart is currently selected in PowerPoint.");
        }
    }
}

/*
 * Inserts an ActiveGraph into the active Excel workbook. It posts a Graph.InsertAGFromCoiEvent
 * event with the given content through the event director and returns the event's RESULT flag.
 * Content must be non-null, a workbook must be active and Excel must not be in edit mode, checked
 * in that order before any event is built.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Coi.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;

namespace BelreVo.OiRemote.Shims.Services
{
    public partial class ExcelActiveGraphShim : IExcelActiveGraphShim
    {
        private readonly IExcelApplicationWrapper _excelApp;

        private readonly ICoiDirectorInternal _coiDirector;
        private readonly ICoiEventFactory _coiEventFactory;

        public ExcelActiveGraphShim(
            ICoiDirectorInternal coiDirector,
            ICoiEventFactory coiEventFactory,
            IExcelApplicationWrapper excelApp)
        { 
            _coiDirector = coiDirector;
            _coiEventFactory = coiEventFactory;
            _excelApp = excelApp;
        }

        public bool AddActiveGraph(string content)
        {
            if (content == null)
            {
                throw new ArgumentNullException(nameof(content));
            }

            if (_excelApp.ActiveWorkbook == null)
            {
                throw new ExcelNoActiveWorkbookException(
                    "Could not add an ActiveGraph because there is no active workbook.");
            }
            if (_excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException(
                    "Excel application must not be in edit mode add an ActiveGraph.");
            }

            // CoiEvent: Graph.InsertAGFromCoiEvent
            // Parameters: 
            // - CHART_CONTENT (type: string) - Embedded AG content format
            // Return:
            // - RESULT (type: bool) - Whether chart was configured, loaded, and inserted
            ICoiEvent coiEvent = _coiEventFactory.CreateCoiEvent();
            coiEvent.ActionID = "Graph.InsertAGFromCoiEvent";
            // The content string is stored unchanged; only null is rejected, so an empty string is
            // still posted.
            coiEvent.SetProperty("CHART_CONTENT", content);
            _coiDirector.PostCoiEvent(coiEvent);

            // RESULT is read back from the same event object after posting; if it isn't a boxed
            // bool, for example when it was never set, the cast throws.
            return (bool)coiEvent.GetProperty("RESULT");
        }
    }
}

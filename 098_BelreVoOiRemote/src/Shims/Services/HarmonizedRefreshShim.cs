using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Coi.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.Shims.Services
{
    public partial class HarmonizedRefreshShim : IHarmonizedRefreshShim
    {
        private readonly IExcelApplicationWrapper _excelApp;

        /// <summary>
        /// The same three events cover workbook, worksheet and selection scope; only the action ID
        /// differs.
        /// </summary>
        private readonly ICoiDirectorInternal _coiDirector;
        private readonly ICoiEventFactory _coiEventFactory;

        public HarmonizedRefreshShim(
            ICoiDirectorInternal coiDirector,
            ICoiEventFactory coiEventFactory,
            IExcelApplicationWrapper excelApp)
        {
            _coiDirector = coiDirector;
            _coiEventFactory = coiEventFactory;
            _excelApp = excelApp;
        }

        public void HarmonizedRefreshWorkbook()
        {
            PostHarmonizedRefreshEvent("HarmonizedRefresh.Workbook");
        }

        public void HarmonizedRefreshWorksheets()
        {
            PostHarmonizedRefreshEvent("HarmonizedRefresh.Worksheet");
        }

        public void HarmonizedRefreshSelection()
        {
            PostHarmonizedRefreshEvent("HarmonizedRefresh.Selection");
        }

        private void PostHarmonizedRefreshEvent(string actionId)
        {
            // Unlike the ActiveGraph shims, edit mode is checked before the workbook, so with no
            // workbook in edit mode the edit-mode error wins.
            if (_excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException(
                    "Excel application must not be in edit mode to perform harmonized refresh.");
            }

            if (_excelApp.ActiveWorkbook == null)
            {
                throw new ExcelNoActiveWorkbookException(
                    "Could not perform harmonized refresh because there is no active workbook.");
            }

            // CoiEvent: HarmonizedRefresh.Workbook
            // Parameters:
            // - (none)
            // Return: (none)
            // Behavior: Performs harmonized refresh on the active workbook
            //
            // CoiEvent: HarmonizedRefresh.Worksheet
            // Parameters:
            // - (none)
            // Return: (none)
            // Behavior: Performs harmonized refresh on all worksheets in the active workbook
            //
            // CoiEvent: HarmonizedRefresh.Selection
            // Parameters:
            // - (none)
            // Return: (none)
            // Behavior: Performs harmonized refresh on selected cells in the active worksheet
            ICoiEvent coiEvent = _coiEventFactory.CreateCoiEvent();
            // No properties are set and no result is read, so success is only the absence of an
            // exception.
            coiEvent.ActionID = actionId;
            _coiDirector.PostCoiEvent(coiEvent);
        }
    }
}

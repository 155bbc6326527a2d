/*
 * Refreshes worksheets through the shim and, unlike the scope-based service, reports a missing
 * sheet by throwing. A non-null sheet list makes the temporary sheets selector run the refresh as
 * a callback with those sheets selected. A null list refreshes without selecting anything. In both
 * cases the optional progress-meter scope wraps only the shim call.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Spreadsheet
{
    /// <inheritdoc/>
    public class HarmonizedRefreshWorksheetsService : IHarmonizedRefreshWorksheetsService
    {
        private readonly ITemporarySheetsSelector _temporarySheetsSelector;
        private readonly IHarmonizedRefreshShim _harmonizedRefreshShim;
        private readonly Func<IDisposable> _disabledProgressMeterScopeFactory;

        public HarmonizedRefreshWorksheetsService(
            IHarmonizedRefreshShim harmonizedRefreshShim,
            ITemporarySheetsSelector temporarySheetsSelector,
            Func<IDisposable> disabledProgressMeterScopeFactory)
        {
            _harmonizedRefreshShim = harmonizedRefreshShim ?? throw new ArgumentNullException(nameof(harmonizedRefreshShim));
            _temporarySheetsSelector = temporarySheetsSelector ?? throw new ArgumentNullException(nameof(temporarySheetsSelector));
            _disabledProgressMeterScopeFactory = disabledProgressMeterScopeFactory ?? throw new ArgumentNullException(nameof(disabledProgressMeterScopeFactory));
        }

        /// <inheritdoc/>
        public void HarmonizedRefresh(HarmonizedRefreshWorksheetsPrimitiveOptions options)
        {
            options = options ?? new HarmonizedRefreshWorksheetsPrimitiveOptions();

            // The null-conditional compare is false for a null list, because null does not equal
            // 0, so only a non-null empty list is skipped; for example, SheetNames = [] logs and
            // returns, while SheetNames = null refreshes the current sheets.
            if (options.SheetNames?.Count == 0)
            {
                OfficeLogger.Info("An empty sheet names collection was provided for harmonized refresh worksheets. Skipping.");
                return;
            }

            try
            {
                if (options.SheetNames != null)
                {
                    _temporarySheetsSelector.SelectSheetsByName(options.SheetNames, () => HarmonizedRefreshWorksheetsWithProgressConfig(options.DisableProgressIndicator));
                }
                else
                {
                    HarmonizedRefreshWorksheetsWithProgressConfig(options.DisableProgressIndicator);
                }
            }
            catch (ExcelSheetNotFoundException e)
            {
                // The selector's not-found exception is rethrown as an invalid-argument exception
                // that keeps the original as its inner exception; other exceptions pass through
                // unchanged.
                throw new InvalidArgumentPrimitiveException("A sheet requested in options.sheetNames was not found in the active workbook", e);
            }
        }

        private void HarmonizedRefreshWorksheetsWithProgressConfig(bool disableProgressIndicator)
        {
            // Disposing null does nothing, so the progress meter is affected only when the flag is
            // true.
            using (disableProgressIndicator ? _disabledProgressMeterScopeFactory.Invoke() : null)
            {
                _harmonizedRefreshShim.HarmonizedRefreshWorksheets();
            }
        }
    }
}

/*
 * Runs one harmonized refresh through the shim for a scope given as text. Bad input comes back as
 * a result carrying a message instead of an exception. HarmonizedRefresh parses the scope and
 * hands off to the selection, worksheets or workbook method. When the options name targets, the
 * selection and worksheets methods pass the refresh as a callback to a temporary ranges or sheets
 * selector. Every path ends in HarmonizedRefreshWithProgressConfig, which can run the shim call
 * inside a scope that turns the progress meter off.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Spreadsheet
{
    /// <inheritdoc/>
    public class HarmonizedRefreshService : IHarmonizedRefreshService
    {
        private readonly IHarmonizedRefreshShim _harmonizedRefreshShim;
        private readonly ITemporaryRangesSelector _temporaryRangesSelector;
        private readonly ITemporarySheetsSelector _temporarySheetsSelector;
        /// <summary>
        /// This is called once per refresh, and only when the options ask to disable the progress
        /// indicator; the object it returns is disposed as soon as that refresh ends.
        /// </summary>
        private readonly Func<IDisposable> _disabledProgressMeterScopeFactory;

        public HarmonizedRefreshService(
            IHarmonizedRefreshShim harmonizedRefreshShim,
            ITemporaryRangesSelector temporaryRangesSelector,
            ITemporarySheetsSelector temporarySheetsSelector,
            Func<IDisposable> disabledProgressMeterScopeFactory)
        {
            _harmonizedRefreshShim = harmonizedRefreshShim ?? throw new ArgumentNullException(nameof(harmonizedRefreshShim));
            _temporaryRangesSelector = temporaryRangesSelector ?? throw new ArgumentNullException(nameof(temporaryRangesSelector));
            _temporarySheetsSelector = temporarySheetsSelector ?? throw new ArgumentNullException(nameof(temporarySheetsSelector));
            _disabledProgressMeterScopeFactory = disabledProgressMeterScopeFactory ?? throw new ArgumentNullException(nameof(disabledProgressMeterScopeFactory));
        }

        /// <inheritdoc/>
        public HarmonizedRefreshResult HarmonizedRefresh(string scope, HarmonizedRefreshPrimitiveOptions options)
        {
            // Null options become defaults, so the later paths can read Ranges, SheetNames and
            // DisableProgressIndicator without null checks.
            options = options ?? new HarmonizedRefreshPrimitiveOptions();
            // Matching ignores case, so "WORKBOOK" selects Workbook, while a null or unknown word
            // yields an error result; Enum.TryParse also accepts numeric text, so "1" selects
            // Worksheets.
            if (!Enum.TryParse(scope, ignoreCase: true, out Scope scopeValue))
            {
                return new HarmonizedRefreshResult($"Invalid scope '{scope}'. Valid values are 'selection', 'worksheets', and 'workbook'.");
            }

            switch (scopeValue)
            {
                case Scope.Selection: return RefreshSelection(options);
                case Scope.Worksheets: return RefreshWorksheets(options);
                case Scope.Workbook: return RefreshWorkbook(options);
                // This is reached only by a parsed value outside the three members, such as the
                // numeric text "5".
                default: throw new InvalidOperationException($"Unhandled scope: {scopeValue}");
            }
        }

        private HarmonizedRefreshResult RefreshSelection(HarmonizedRefreshPrimitiveOptions options)
        {
            try
            {
                if (options.Ranges != null && options.Ranges.Count > 0)
                {
                    // The refresh is passed as a callback, so it runs while the selector has the
                    // requested ranges selected.
                    _temporaryRangesSelector.SelectRanges(options.Ranges, () => HarmonizedRefreshWithProgressConfig(_harmonizedRefreshShim.HarmonizedRefreshSelection, options.DisableProgressIndicator));
                }
                else
                {
                    // With no ranges given, the refresh acts on whatever is currently selected.
                    HarmonizedRefreshWithProgressConfig(_harmonizedRefreshShim.HarmonizedRefreshSelection, options.DisableProgressIndicator);
                }

                return new HarmonizedRefreshResult();
            }
            catch (ExcelRangeInvalidException ex)
            {
                // Only an invalid range becomes an error result; any other exception from the
                // selector or the shim propagates, and the worksheets path follows the same
                // pattern for a missing sheet.
                return new HarmonizedRefreshResult(ex.Message);
            }
        }

        private HarmonizedRefreshResult RefreshWorksheets(HarmonizedRefreshPrimitiveOptions options)
        {
            try
            {
                if (options.SheetNames != null && options.SheetNames.Count > 0)
                {
                    _temporarySheetsSelector.SelectSheetsByName(options.SheetNames, () => HarmonizedRefreshWithProgressConfig(_harmonizedRefreshShim.HarmonizedRefreshWorksheets, options.DisableProgressIndicator));
                }
                else
                {
                    HarmonizedRefreshWithProgressConfig(_harmonizedRefreshShim.HarmonizedRefreshWorksheets, options.DisableProgressIndicator);
                }

                return new HarmonizedRefreshResult();
            }
            catch (ExcelSheetNotFoundException ex)
            {
                return new HarmonizedRefreshResult(ex.Message);
            }
        }

        private HarmonizedRefreshResult RefreshWorkbook(HarmonizedRefreshPrimitiveOptions options)
        {
            // There is no catch here, so any exception from the workbook refresh reaches the
            // caller.
            HarmonizedRefreshWithProgressConfig(_harmonizedRefreshShim.HarmonizedRefreshWorkbook, options.DisableProgressIndicator);
            return new HarmonizedRefreshResult();
        }

        private void HarmonizedRefreshWithProgressConfig(Action refreshAction, bool disableProgressIndicator)
        {
            // A using over null is allowed and disposes nothing, so progress display is left alone
            // when the flag is false; when it is true, the scope is disposed even if the refresh
            // throws.
            using (disableProgressIndicator ? _disabledProgressMeterScopeFactory.Invoke() : null)
            {
                refreshAction.Invoke();
            }
        }

        private enum Scope
        {
            Selection,
            Worksheets,
            Workbook,
        }
    }
}

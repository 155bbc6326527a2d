using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Routes the refresh command to a dedicated service instead of the spreadsheet handler.
    /// </summary>
    public class HarmonizedRefreshWorksheetsPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IHarmonizedRefreshWorksheetsService _harmonizedRefreshWorksheetsService;

        public string Name => "spreadsheet.harmonizedRefreshWorksheets";
        /// <summary>
        /// Unlike the other handlers in this folder, the dependency is not null-checked here, so a
        /// missing service only fails when Invoke runs.
        /// </summary>
        public HarmonizedRefreshWorksheetsPrimitiveHandler(IHarmonizedRefreshWorksheetsService harmonizedRefreshWorksheetsService)
        {
            _harmonizedRefreshWorksheetsService = harmonizedRefreshWorksheetsService;
        }
        
        /// <summary>
        /// Refreshes all data in every worksheet, only when data is missing or outdated.
        /// </summary>
        public void Invoke(HarmonizedRefreshWorksheetsPrimitiveOptions options = null)
        {
            // Null options become a default instance with no sheet names and the progress
            // indicator enabled, because a bool defaults to false.
            _harmonizedRefreshWorksheetsService.HarmonizedRefresh(options ?? new HarmonizedRefreshWorksheetsPrimitiveOptions());
        }
    }

    /// <summary>
    /// Options sent by the caller for the refresh command; the service reads both properties.
    /// </summary>
    public class HarmonizedRefreshWorksheetsPrimitiveOptions
    {
        /// <summary>
        /// The sheetNames in the Workbook that should have their content refreshed.
        /// The content from these sheets will get harmonized refreshed
        /// </summary>
        public IList<string> SheetNames { get; set; }
        
        /// <summary>
        ///     Boolean property used to disable the progress bar in the window that would display the plugins progress
        /// </summary>
        public bool DisableProgressIndicator { get; set; }
    }
}

/*
 * Assembles the Excel set of primitive handlers. Create turns a director whose context holds an
 * Excel Application into concrete services. The constructor checks those services and stores them,
 * and CreatePrimitiveHandlers wraps each stored service in the handlers that use it. Create builds
 * single instances that several services share, such as one application wrapper, one file system,
 * one chart handler and one harmonized-refresh shim. The constructor must finish before
 * CreatePrimitiveHandlers is called, and each later call returns new handler objects built over
 * those same stored services.
 */
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Charting;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet.Charting;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Primitives.Handlers.Spreadsheet;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Coi.Services;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Spreadsheet;
using BelreVo.OiRemote.Shims.Services;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote;
using Microsoft.Office.Interop.Excel;
using IFileSystem = System.IO.Abstractions.IFileSystem;
using FileSystem = System.IO.Abstractions.FileSystem;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.Spreadsheet
{
    /// <summary>
    /// All state lives in readonly fields set once in the constructor, so the services handed to
    /// handlers never change for the life of the factory.
    /// </summary>
    internal class ExcelPrimitiveHandlersFactory : IOfficePrimitivesHandlersFactory
    {
        private readonly IWorksheetsFromBase64Inserter _worksheetsFromBase64Inserter;
        /// <summary>
        /// Filled from the ExcelActiveGraphShim property of the active-graph bundle, not from a
        /// parameter of its own.
        /// </summary>
        private readonly IExcelActiveGraphShim _insertExcelActiveGraphShim;
        private readonly IActiveGraphCommandShim _activeGraphCommandShim;
        /// <summary>
        /// Backs most of the handlers in CreatePrimitiveHandlers; a change to this service affects
        /// all of them at once.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        /// <summary>
        /// When built through Create, this is the same instance that was given to
        /// ExcelActiveGraphCommandShim, so chart primitives and active-graph commands act through
        /// one chart handler.
        /// </summary>
        private readonly ISpreadsheetChartHandler _spreadsheetChartHandler;
        /// <summary>
        /// When built through Create, this and _harmonizedRefreshService share one
        /// HarmonizedRefreshShim and one TemporarySheetsSelector.
        /// </summary>
        private readonly IHarmonizedRefreshWorksheetsService _harmonizedRefreshWorksheetsService;
        private readonly IHarmonizedRefreshService _harmonizedRefreshService;
        private readonly IExcelAddPictureFromBase64 _excelAddPictureFromBase64;
        /// <summary>
        /// Filled, together with _getChartImageAsBase64Service, from the Base64 bundle rather than
        /// from separate parameters.
        /// </summary>
        private readonly IGetWorksheetsAsBase64Service _getWorksheetsAsBase64Service;
        private readonly IGetChartImageAsBase64Service _getChartImageAsBase64Service;
        private readonly ISpellCheckService _spellCheckService;

        /// <summary>
        /// Two bundle objects stand in for four separate services. Every other argument is checked
        /// for null here, and a null makes the constructor throw ArgumentNullException naming that
        /// parameter.
        /// </summary>
        public ExcelPrimitiveHandlersFactory(
            ExcelActiveGraphDependencies activeGraphShims,
            IWorksheetsFromBase64Inserter worksheetsFromBase64Inserter,
            ISpreadsheetHandler spreadsheetHandler,
            ISpreadsheetChartHandler spreadsheetChartHandler,
            IHarmonizedRefreshWorksheetsService harmonizedRefreshWorksheetsService,
            IHarmonizedRefreshService harmonizedRefreshService,
            IExcelAddPictureFromBase64 excelAddPictureFromBase64,
            ExcelBase64Dependencies base64Services,
            ISpellCheckService spellCheckService)
        {
            // The bundles are checked before their properties are read, so a null bundle gives
            // ArgumentNullException instead of NullReferenceException at the property access
            // below.
            if (activeGraphShims == null) { throw new ArgumentNullException(nameof(activeGraphShims)); }
            if (base64Services == null) { throw new ArgumentNullException(nameof(base64Services)); }

            // No null check is needed here because the ExcelActiveGraphDependencies constructor
            // already rejects null shims.
            _insertExcelActiveGraphShim = activeGraphShims.ExcelActiveGraphShim;
            _activeGraphCommandShim = activeGraphShims.ActiveGraphCommandShim;
            _worksheetsFromBase64Inserter = worksheetsFromBase64Inserter ?? throw new ArgumentNullException(nameof(worksheetsFromBase64Inserter));
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
            _spreadsheetChartHandler = spreadsheetChartHandler ?? throw new ArgumentNullException(nameof(spreadsheetChartHandler));
            _harmonizedRefreshWorksheetsService = harmonizedRefreshWorksheetsService ?? throw new ArgumentNullException(nameof(harmonizedRefreshWorksheetsService));
            _harmonizedRefreshService = harmonizedRefreshService ?? throw new ArgumentNullException(nameof(harmonizedRefreshService));
            _excelAddPictureFromBase64 = excelAddPictureFromBase64 ?? throw new ArgumentNullException(nameof(excelAddPictureFromBase64));
            // These come from the Base64 bundle, whose constructor already rejects nulls, so they
            // are stored without checking.
            _getWorksheetsAsBase64Service = base64Services.GetWorksheetsAsBase64Service;
            _getChartImageAsBase64Service = base64Services.GetChartImageAsBase64Service;
            _spellCheckService = spellCheckService ?? throw new ArgumentNullException(nameof(spellCheckService));
        }

        /// <summary>
        /// Builds the factory on the director's Excel. Every service acts on that one Application,
        /// through one wrapper, as PowerPointPrimitiveHandlersFactory.Create does for PowerPoint.
        /// </summary>
        public static IOfficePrimitivesHandlersFactory Create(ICoiDirectorInternal coiDirector)
        {
            // The director is checked first because the next step reads its Context.
            if (coiDirector == null)
                throw new ArgumentNullException(nameof(coiDirector));

            // The type pattern is false both for a null Application and for any object that is not
            // the Excel interop Application, and in either case Create throws instead of building
            // services.
            if (!(coiDirector.Context.Application is Application excel))
                throw new InvalidOperationException($"Failed to create {nameof(ExcelPrimitiveHandlersFactory)}: not in an Excel context.");

            // This one wrapper is passed to both active-graph shims, the refresh shim, both
            // temporary selectors, the file inserter and the picture adder, so all of them work on
            // the same wrapped Application.
            var wrapper = new ExcelApplicationWrapper(new ExcelApplication(excel));
            // One event factory is shared by ExcelActiveGraphShim and HarmonizedRefreshShim.
            var coiEventFactory = new CoiEventFactory();
            // One file-system abstraction serves the Base64 worksheet inserter, the picture adder
            // and both Base64 getter services.
            IFileSystem fileSystem = new FileSystem();
            // Kept in a local because it is needed twice: once inside the command shim, and once
            // as the factory's own chart handler.
            var chartHandler = new SpreadsheetChartHandler(excel);
            // Both refresh services receive this same shim instance.
            var harmonizedRefreshShim = new HarmonizedRefreshShim(coiDirector, coiEventFactory, wrapper);
            // Shared by both refresh services, while only HarmonizedRefreshService gets a
            // TemporaryRangesSelector as well.
            var sheetsSelector = new TemporarySheetsSelector(wrapper);
            // Handed to the services as a factory rather than as a single object, so each call
            // yields a new DisabledProgressMeterScope, which is returned as an IDisposable.
            Func<IDisposable> disabledProgressMeterScope = () => new DisabledProgressMeterScope();

            // The arguments follow the order of the constructor's parameters: the active-graph
            // bundle first, then the Base64 bundle eighth and the spell-check service last.
            return new ExcelPrimitiveHandlersFactory(
                new ExcelActiveGraphDependencies(new ExcelActiveGraphShim(coiDirector, coiEventFactory, wrapper),
                                                 new ExcelActiveGraphCommandShim(wrapper, excel, chartHandler)),
                new WorksheetsFromBase64Inserter(fileSystem, new WorksheetsFromFileInserter(excel, wrapper)),
                new SpreadsheetHandler(excel, coiDirector),
                chartHandler,
                new HarmonizedRefreshWorksheetsService(harmonizedRefreshShim, sheetsSelector, disabledProgressMeterScope),
                new HarmonizedRefreshService(harmonizedRefreshShim, new TemporaryRangesSelector(wrapper), sheetsSelector, disabledProgressMeterScope),
                new ExcelAddPictureFromBase64(wrapper, fileSystem),
                new ExcelBase64Dependencies(new GetWorksheetsAsBase64Service(excel, fileSystem), new GetChartImageAsBase64Service(excel, fileSystem)),
                new SpellCheckService(excel));
        }

        /// <summary>
        /// Returns a new list on each call. The handlers in two lists are different objects, but
        /// they wrap the same service instances held in the fields.
        /// </summary>
        public IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers()
        {
            // Each entry takes exactly one stored service. A new Excel primitive is exposed by
            // adding its handler here with the service it needs, and an entry left out of this
            // list is never built by the factory.
            return new List<IPrimitiveHandler>
            {
                new AddActiveGraphPrimitiveHandler(_insertExcelActiveGraphShim),
                new InsertWorksheetsPrimitiveHandler(_worksheetsFromBase64Inserter),
                new AddWorksheetPrimitiveHandler(_spreadsheetHandler),
                new AddWorkbookPrimitiveHandler(_spreadsheetHandler),
                new ActivateWorkbookPrimitiveHandler(_spreadsheetHandler),
                new HarmonizedRefreshWorksheetsPrimitiveHandler(_harmonizedRefreshWorksheetsService),
                new HarmonizedRefreshPrimitiveHandler(_harmonizedRefreshService),
                new InsertContentsToRangePrimitiveHandler(_spreadsheetHandler),
                new GetRangeInfoPrimitiveHandler(_spreadsheetHandler),
                new GetActiveCellAddressPrimitiveHandler(_spreadsheetHandler),
                new GetWorkbookSheetsPrimitiveHandler(_spreadsheetHandler),
                new GetSelectedAddressRangePrimitiveHandler(_spreadsheetHandler),
                new SelectRangePrimitiveHandler(_spreadsheetHandler),
                new GetCalculationModePrimitiveHandler(_spreadsheetHandler),
                new SetCalculationModePrimitiveHandler(_spreadsheetHandler),
                new ApplicationCalculatePrimitiveHandler(_spreadsheetHandler),
                new GetOpenWorkbooksPrimitiveHandler(_spreadsheetHandler),
                new GetWorkbookConnectionsPrimitiveHandler(_spreadsheetHandler),
                new ParseFormulasPrimitiveHandler(_spreadsheetHandler),
                new GetWorkbookNamedObjectsPrimitiveHandler(_spreadsheetHandler),
                new AddNamedObjectPrimitiveHandler(_spreadsheetHandler),
                new RemoveNamedObjectPrimitiveHandler(_spreadsheetHandler),
                new RemoveUnusedNamedRangesPrimitiveHandler(_spreadsheetHandler),
                new ResizeExcelElementsPrimitiveHandler(_spreadsheetHandler),
                new ApplyFormattingPrimitiveHandler(_spreadsheetHandler),
                new InsertRangePrimitiveHandler(_spreadsheetHandler),
                new DeleteRangePrimitiveHandler(_spreadsheetHandler),
                new GetRangeSnapshotPrimitiveHandler(_spreadsheetHandler),
                new CopyWorksheetPrimitiveHandler(_spreadsheetHandler),
                new MoveRangePrimitiveHandler(_spreadsheetHandler),
                new GetActiveExcelContextPrimitiveHandler(_spreadsheetHandler),
                new GetChartsPrimitiveHandler(_spreadsheetChartHandler),
                new GetTablesPrimitiveHandler(_spreadsheetHandler),
                new GetRangeAsCsvPrimitiveHandler(_spreadsheetHandler),
                new AddImageFromBase64PrimitiveHandler(_excelAddPictureFromBase64),
                new HideRowsPrimitiveHandler(_spreadsheetHandler),
                new HideColumnsPrimitiveHandler(_spreadsheetHandler),
                new FreezeUnfreezePanesPrimitiveHandler(_spreadsheetHandler),
                new ShowRowsPrimitiveHandler(_spreadsheetHandler),
                new ShowColumnsPrimitiveHandler(_spreadsheetHandler),
                new GroupColumnsPrimitiveHandler(_spreadsheetHandler),
                new GroupRowsPrimitiveHandler(_spreadsheetHandler),
                new UngroupColumnsPrimitiveHandler(_spreadsheetHandler),
                new UngroupRowsPrimitiveHandler(_spreadsheetHandler),
                new ActivateWorksheetPrimitiveHandler(_spreadsheetHandler),
                new RenameWorksheetPrimitiveHandler(_spreadsheetHandler),
                new DeleteWorksheetPrimitiveHandler(_spreadsheetHandler),
                new MoveSheetPrimitiveHandler(_spreadsheetHandler),
                new BeginUndoPrimitiveHandler(_spreadsheetHandler),
                new EndUndoPrimitiveHandler(_spreadsheetHandler),
                new GetWorksheetsAsBase64PrimitiveHandler(_getWorksheetsAsBase64Service),
                new ModifyShapesPrimitiveHandler(_spreadsheetHandler),
                new DeleteShapePrimitiveHandler(_spreadsheetHandler),
                new SelectShapesPrimitiveHandler(_spreadsheetHandler),
                new SetWorksheetVisibilityPrimitiveHandler(_spreadsheetHandler),
                new ProtectSheetPrimitiveHandler(_spreadsheetHandler),
                new UnprotectSheetPrimitiveHandler(_spreadsheetHandler),
                new AddExcelChartPrimitiveHandler(_spreadsheetChartHandler),
                new ProcessActiveGraphCommandPrimitiveHandler(_activeGraphCommandShim),
                new UpdateExcelChartPrimitiveHandler(_spreadsheetChartHandler),
                new ClearRangePrimitiveHandler(_spreadsheetHandler),
                new AddValidationPrimitiveHandler(_spreadsheetHandler),
                new DeleteValidationPrimitiveHandler(_spreadsheetHandler),
                new SortRangePrimitiveHandler(_spreadsheetHandler),
                new SearchPrimitiveHandler(_spreadsheetHandler),
                new GetFilterPrimitiveHandler(_spreadsheetHandler),
                new AddFilterPrimitiveHandler(_spreadsheetHandler),
                new ClearFilterPrimitiveHandler(_spreadsheetHandler),
                new GetCellErrorsPrimitiveHandler(_spreadsheetHandler),
                new AddSeriesToChartPrimitiveHandler(_spreadsheetChartHandler),
                new UpdateSeriesInChartPrimitiveHandler(_spreadsheetChartHandler),
                new RemoveSeriesFromChartPrimitiveHandler(_spreadsheetChartHandler),
                new GetChartImageAsBase64PrimitiveHandler(_getChartImageAsBase64Service),
                new CreateDataTablePrimitiveHandler(_spreadsheetHandler),
                new GetAllHyperlinksInWorkbookPrimitiveHandler(_spreadsheetHandler),
                new RemoveMatchingHyperlinksPrimitiveHandler(_spreadsheetHandler),
                new GetExternalLinksPrimitiveHandler(_spreadsheetHandler),
                new BreakExternalLinkPrimitiveHandler(_spreadsheetHandler),
                new SpellCheckPrimitiveHandler(_spellCheckService),
                new ClearDocumentPropertiesPrimitiveHandler(_spreadsheetHandler),
                new GetDocumentPropertiesPrimitiveHandler(_spreadsheetHandler),
                new GetNotePrimitiveHandler(_spreadsheetHandler),
                new SetNotePrimitiveHandler(_spreadsheetHandler),
                new DeleteNotePrimitiveHandler(_spreadsheetHandler),
                new GetAllNotesPrimitiveHandler(_spreadsheetHandler),
                new GetCommentPrimitiveHandler(_spreadsheetHandler),
                new SetCommentPrimitiveHandler(_spreadsheetHandler),
                new DeleteCommentPrimitiveHandler(_spreadsheetHandler),
                new GetAllCommentsPrimitiveHandler(_spreadsheetHandler),
                new GetCircularReferencesPrimitiveHandler(_spreadsheetHandler),
                new OpenWorkbookPrimitiveHandler(_spreadsheetHandler),
                new SaveWorkbookPrimitiveHandler(_spreadsheetHandler),
                new SaveWorkbookAsPrimitiveHandler(_spreadsheetHandler),
                new SetSheetZoomPrimitiveHandler(_spreadsheetHandler),
                new SetGridlinesDisplayPrimitiveHandler(_spreadsheetHandler),
                new HardcodeFormulasPrimitiveHandler(_spreadsheetHandler),
                new GetHiddenContentPrimitiveHandler(_spreadsheetHandler)
            };
        }
    }
}

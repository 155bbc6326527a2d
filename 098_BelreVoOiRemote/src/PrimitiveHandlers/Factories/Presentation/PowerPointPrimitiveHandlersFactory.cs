/*
 * Builds every PowerPoint primitive handler for a remote session and wires up the services they
 * depend on. Create checks that the director is running inside PowerPoint and that the PresLink
 * IGlobal can be obtained. It then builds one object graph in which a single application wrapper,
 * file system, presentation locator, slide selector and exporter are shared by the services. The
 * constructor null-checks each service and keeps it in a readonly field. CreatePrimitiveHandlers
 * then hands those same instances to a fresh list of handlers, so handlers that take the same
 * service share one object.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Charting;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Finster.Experimental;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Charting;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Shims.Services;
using BelreVo.OfficeExtractor.PowerPoint.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.OiRemote.Windows.Helpers;
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.Coi.Services;
using BelreVo.Utilities.Office.OiRemote.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;
using IFileSystem = System.IO.Abstractions.IFileSystem;
using FileSystem = System.IO.Abstractions.FileSystem;
using BelreVo.Interop.CoiDirector;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.Presentation
{
    internal partial class PowerPointPrimitiveHandlersFactory : IOfficePrimitivesHandlersFactory
    {
        /// <summary>
        /// These fields are assigned only in the constructor and are never null afterwards. Several
        /// handlers built by CreatePrimitiveHandlers receive the same instance.
        /// </summary>
        private readonly ISlideTagger _addSlideTags;
        private readonly IPowerPointApplicationWrapper _applicationWrapper;
        private readonly IPresentationExtractor2 _presentationExtractor2;
        private readonly IPowerPointPresentationOperations _presentationOperations;
        private readonly IPowerPointShapeOperations _shapeOperations;
        private readonly IUndo _undo;

        /// <summary>
        /// The PresLink shim is used by six handlers and by both PresLink file services. The
        /// locator is passed to more handlers than any other service.
        /// </summary>
        readonly IDMPowerPointShim _dmPowerPointShim;
        readonly IPowerPointActiveGraphShim _powerPointActiveGraphShim;
        readonly IActiveGraphCommandShim _activeGraphCommandShim;
        readonly IPresentationExtractor _presentationExtractor;
        readonly IPresentationByRefLocator _presentationLocator;
        readonly IPresentationAddPictureFromBase64 _addImageService;
        readonly IExportPresentationAsBase64PrimitivesService _exportPresentationAsBase64PrimitivesService;
        readonly IExportSlideAsBase64PrimitivesService _exportSlideAsBase64PrimitivesService;
        readonly IOpenPresentationFromBase64Service _openPresentationFromBase64Service;
        readonly IGetSlideImagesAsBase64PrimitivesService _getSlideImagesAsBase64PrimitivesService;
        readonly IFetchPreslinkFilesService _fetchPreslinkFilesService;
        readonly IGetPreslinkFilePathsService _getPreslinkFilePathsService;

        /// <summary>
        /// Acts as the composition root. Locals are built in dependency order because each
        /// constructor takes objects created above it, so moving a line above its inputs will not
        /// compile. Any failed precondition throws before any object is created.
        /// </summary>
        public static IOfficePrimitivesHandlersFactory Create(ICoiDirectorInternal coiDirector)
        {
            // The null check must come first because the next check dereferences
            // coiDirector.Context.
            if (coiDirector == null)
                throw new ArgumentNullException(nameof(coiDirector));

            // The pattern match both rejects non-PowerPoint hosts and binds ppt, the raw interop
            // application used by the tagger, extractor, command shim and PowerPointApplication
            // below.
            if (!(coiDirector.Context.Application is PowerPoint.Application ppt))
                throw new InvalidOperationException($"Failed to create {nameof(PowerPointPrimitiveHandlersFactory)}: not in an PowerPoint context.");

            // Exceptions raised while looking up the IGlobal go only to the debug log through the
            // callback, so a lookup failure shows up here as null and is turned into an
            // InvalidOperationException.
            var dmPppIGlobal = CoiHandlerHelper.GetPresLinkPptIGlobal(ex => Log.Debug(ex));
            if (dmPppIGlobal == null)
                throw new InvalidOperationException($"Unable to initialize {nameof(DmPowerPointShim)}: PresLink PowerPoint IGlobal is null.");

            // This shim instance is shared with FetchPreslinkFilesService and
            // GetPreslinkFilePathsService, not just with the handlers.
            var dmPowerPointShim = new DmPowerPointShim(dmPppIGlobal);
            // ShapeTagger is given the raw interop application, while most services below work
            // through the wrapper.
            var autoTagger = new ShapeTagger(ppt);
            var coiEventFactory = new CoiEventFactory();
            // Two layers wrap ppt: pptApp, which Undo uses directly, and wrapper, which every
            // other PowerPoint service shares.
            var pptApp = new PowerPointApplication(ppt);
            var wrapper = new PowerPointApplicationWrapper(pptApp);
            // The active-graph shim also receives the director and a new event factory, unlike the
            // command shim, which takes the wrapper and the raw application.
            var powerPointActiveGraphShim = new PowerPointActiveGraphShim(coiDirector, coiEventFactory, wrapper);
            var activeGraphCommandShim = new PowerPointActiveGraphCommandShim(wrapper, ppt);
            var presentationExtractor = new OfficeInteropPresentationExtractor(ppt);
            var presentationExtractor2 = new OfficeInteropPresentationExtractor2();
            var presentationTagger = new PresentationTagger();
            // presentationOperations must exist before shapeOperations, which takes it as a
            // dependency.
            var presentationOperations = new PowerPointPresentationOperations(wrapper, presentationTagger);
            var shapeOperations = new PowerPointShapeOperations(wrapper, presentationOperations, autoTagger);
            // One file system abstraction is shared by the exporter, the add-picture service and
            // the open-from-Base64 service.
            IFileSystem fileSystem = new FileSystem();
            // A single locator instance is given to the four export and PresLink services and to
            // the handlers through the constructor.
            var presentationByRefLocator = new PresentationByRefLocator(wrapper);
            // The same exporter serves presentation export, slide export, slide images and the
            // PresLink fetch service.
            var powerPointExporter = new PowerPointExporter(fileSystem, null);
            // One slide selector is shared by the add-picture service and the three export
            // services.
            var powerPointSlideSelector = new PowerPointSlideSelector();
            var addImageService = new PresentationAddPictureFromBase64(wrapper, fileSystem, powerPointSlideSelector);
            var exportPresentationAsBase64PrimitivesService = new ExportPresentationAsBase64PrimitivesService(wrapper, presentationByRefLocator, powerPointSlideSelector, powerPointExporter);
            var exportSlideAsBase64PrimitivesService = new ExportSlideAsBase64PrimitivesService(presentationByRefLocator, powerPointSlideSelector, powerPointExporter, wrapper);
            // Undo is built on pptApp rather than on the wrapper.
            var undo = new Undo(pptApp);
            var slideTags = new SlideTagger(wrapper);
            var openPresentationFromBase64Service = new OpenPresentationFromBase64Service(wrapper, fileSystem, null);
            var getSlideImagesAsBase64PrimitivesService = new GetSlideImagesAsBase64PrimitivesService(wrapper, presentationByRefLocator, powerPointSlideSelector, powerPointExporter);
            // The zip builder is used only by the PresLink fetch service.
            var preslinkZipBuilder = new PresLinkZipBuilder();
            var fetchPreslinkFilesService = new FetchPreslinkFilesService(presentationByRefLocator, powerPointExporter, dmPowerPointShim, preslinkZipBuilder);
            var getPreslinkFilePathsService = new GetPreslinkFilePathsService(presentationByRefLocator, dmPowerPointShim);

            // Arguments are positional, so their order must match the constructor's parameter
            // list. For example, slideTags is second because the second parameter is addSlideTags.
            // A swap between two parameters of the same interface type would still compile.
            return new PowerPointPrimitiveHandlersFactory(dmPowerPointShim,
                                                        slideTags,
                                                        powerPointActiveGraphShim,
                                                        activeGraphCommandShim,
                                                        presentationExtractor,
                                                        presentationExtractor2,
                                                        presentationByRefLocator,
                                                        addImageService,
                                                        shapeOperations,
                                                        wrapper,
                                                        presentationOperations,
                                                        exportPresentationAsBase64PrimitivesService,
                                                        exportSlideAsBase64PrimitivesService,
                                                        getSlideImagesAsBase64PrimitivesService,
                                                        undo,
                                                        openPresentationFromBase64Service,
                                                        fetchPreslinkFilesService,
                                                        getPreslinkFilePathsService);
        }

        /// <summary>
        /// Takes every dependency as an interface, so any implementation can be supplied. No
        /// parameter is optional, and a null for any of them throws ArgumentNullException naming
        /// that parameter.
        /// </summary>
        public PowerPointPrimitiveHandlersFactory(IDMPowerPointShim dmPowerPointShim,
            ISlideTagger addSlideTags,
            IPowerPointActiveGraphShim insertPowerPointActiveGraphShim,
            IActiveGraphCommandShim activeGraphCommandShim,
            IPresentationExtractor presentationExtractor,
            IPresentationExtractor2 presentationExtractor2,
            IPresentationByRefLocator presentationLocator,
            IPresentationAddPictureFromBase64 addImageService,
            IPowerPointShapeOperations shapeOperations,
            IPowerPointApplicationWrapper applicationWrapper,
            IPowerPointPresentationOperations presentationOperations,
            IExportPresentationAsBase64PrimitivesService exportPresentationAsBase64PrimitivesService,
            IExportSlideAsBase64PrimitivesService exportSlideAsBase64PrimitivesService,
            IGetSlideImagesAsBase64PrimitivesService getSlideImagesAsBase64PrimitivesService,
            IUndo undo, IOpenPresentationFromBase64Service openPresentationFromBase64Service,
            IFetchPreslinkFilesService fetchPreslinkFilesService, IGetPreslinkFilePathsService getPreslinkFilePathsService)
        {
            // Each assignment checks for null before the field is set. If an argument is null,
            // construction stops at that line and the object is never returned.
            _dmPowerPointShim = dmPowerPointShim ?? throw new ArgumentNullException(nameof(dmPowerPointShim));
            // The parameter insertPowerPointActiveGraphShim is stored in
            // _powerPointActiveGraphShim, the field passed to AddActiveGraphPrimitiveHandler.
            _powerPointActiveGraphShim = insertPowerPointActiveGraphShim ?? throw new ArgumentNullException(nameof(insertPowerPointActiveGraphShim));
            _activeGraphCommandShim = activeGraphCommandShim ?? throw new ArgumentNullException(nameof(activeGraphCommandShim));
            _addSlideTags = addSlideTags ?? throw new ArgumentNullException(nameof(addSlideTags));
            _presentationExtractor = presentationExtractor ?? throw new ArgumentNullException(nameof(presentationExtractor));
            _presentationExtractor2 = presentationExtractor2 ?? throw new ArgumentNullException(nameof(presentationExtractor2));
            _presentationLocator = presentationLocator ?? throw new ArgumentNullException(nameof(presentationLocator));
            _addImageService = addImageService ?? throw new ArgumentNullException(nameof(addImageService));
            _shapeOperations = shapeOperations ?? throw new ArgumentNullException(nameof(shapeOperations));
            _presentationOperations = presentationOperations ?? throw new ArgumentNullException(nameof(presentationOperations));
            _applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
            _exportPresentationAsBase64PrimitivesService = exportPresentationAsBase64PrimitivesService ?? throw new ArgumentNullException(nameof(exportPresentationAsBase64PrimitivesService));
            _exportSlideAsBase64PrimitivesService = exportSlideAsBase64PrimitivesService ?? throw new ArgumentNullException(nameof(exportSlideAsBase64PrimitivesService));
            _getSlideImagesAsBase64PrimitivesService = getSlideImagesAsBase64PrimitivesService ?? throw new ArgumentNullException(nameof(getSlideImagesAsBase64PrimitivesService));
            _undo = undo ?? throw new ArgumentNullException(nameof(undo));
            _openPresentationFromBase64Service = openPresentationFromBase64Service ?? throw new ArgumentNullException(nameof(openPresentationFromBase64Service));
            _fetchPreslinkFilesService = fetchPreslinkFilesService ?? throw new ArgumentNullException(nameof(fetchPreslinkFilesService));
            _getPreslinkFilePathsService = getPreslinkFilePathsService ?? throw new ArgumentNullException(nameof(getPreslinkFilePathsService));
        }

        /// <summary>
        /// Each call returns a new list of 40 new handler objects. The services they wrap are the
        /// factory's shared field instances, so handlers from separate calls still act on the same
        /// wrapper, locator and undo service.
        /// </summary>
        public IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers()
        {
            // Only PresentationExtractorFactory and ShapeModifier are created per call rather than
            // taken from fields. BeginUndo, EndUndo and SetUndoText receive the same IUndo
            // instance, and only the last two also take the locator. GetChartsPrimitiveHandler
            // depends only on the locator. Most presentation-scoped handlers pair a service with
            // _presentationLocator, while shape handlers take only _shapeOperations.
            return new List<IPrimitiveHandler>
            {
                new GetSelectedShapesHandler(_dmPowerPointShim),
                new InsertPitchbookPowerPointSlidesFromBase64PrimitiveHandler(_dmPowerPointShim),
                new InsertSlidesFromBase64Handler(_dmPowerPointShim, _presentationLocator),
                new InsertSlidesFromBase64WithSourceFormattingHandler(_dmPowerPointShim, _presentationLocator),
                new PresentationRefreshShapeLinksHandler(_dmPowerPointShim),
                new GetExcelAvailabilityPrimitiveHandler(_dmPowerPointShim),
                new AddActiveGraphPrimitiveHandler(_powerPointActiveGraphShim),
                new AddShapeTagsHandler(_shapeOperations),
                new AddSlideTagsHandler(_addSlideTags, _presentationLocator),
                new AddPresentationTagsHandler(_presentationOperations, _presentationLocator),
                new SwitchSmartComponentHandler(_dmPowerPointShim),
                new RunOfficeExtractorHandler(_presentationExtractor, _presentationLocator, new PresentationExtractorFactory()),
                new RunOfficeExtractor2Handler(_presentationLocator, _presentationExtractor2),
                new AddImageFromBase64Handler(_addImageService, _presentationLocator),
                new DeleteShapesHandler(_shapeOperations),
                new DeleteSlidesHandler(_presentationOperations, _presentationLocator),
                new SetSelectedShapesHandler(_shapeOperations),
                new SetSelectedSlidesHandler(_presentationOperations),
                new GetSlideCountHandler(_presentationOperations),
                new GetSlideSetupHandler(_presentationOperations),
                new GetOpenPresentationsHandler(_presentationOperations),
                new ModifyShapesHandler(_shapeOperations, new ShapeModifier()),
                new PerformBatchPptOperationsHandler(_presentationOperations, _presentationLocator),
                new GetSlideListHandler(_presentationLocator, _addSlideTags),
                new ExportPresentationAsBase64Handler(_exportPresentationAsBase64PrimitivesService),
                new ExportSlideAsBase64Handler(_exportSlideAsBase64PrimitivesService),
                new GetSlideImagesAsBase64Handler(_getSlideImagesAsBase64PrimitivesService),
                new BeginUndoPrimitiveHandler(_undo),
                new EndUndoPrimitiveHandler(_undo, _presentationLocator),
                new SetUndoTextPrimitiveHandler(_undo, _presentationLocator),
                new GetActivePresentationContextHandler(_applicationWrapper, _presentationOperations),
                new AddSlidePrimitiveHandler(_presentationOperations, _presentationLocator),
                new SetSlideLayoutPrimitiveHandler(_presentationOperations, _presentationLocator),
                new AddPresentationHandler(_applicationWrapper),
                new OpenPresentationFromBase64Handler(_openPresentationFromBase64Service),
                new ProcessActiveGraphCommandPrimitiveHandler(_activeGraphCommandShim),
                new ActivatePresentationHandler(_presentationLocator),
                new FetchPreslinkFilesHandler(_fetchPreslinkFilesService),
                new GetPreslinkFilePathsHandler(_getPreslinkFilePathsService),
                new GetChartsPrimitiveHandler(_presentationLocator)
            };

        }
    }
}

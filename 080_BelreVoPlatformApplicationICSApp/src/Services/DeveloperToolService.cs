/*
 * Provides developer-tool actions, exported as a single shared part, that dump application data to
 * local JSON or XML files and load chart documents, templates and drawing-tool options back from
 * them. All local file access goes through two private helpers, ReadFileContentFromLocalDiskAsync
 * and WriteFileContentToLocalDiskAsync. Each helper opens a file chooser through the dialog
 * services on the coordinator's UI schedule. The read helper yields null when the user cancels or
 * the read fails, and every caller turns null content into a no-op. Services are looked up from
 * the injected provider at each use rather than kept in fields. The data cache time and mode live
 * in int fields that the setters change only through Interlocked.Exchange.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

using BelreVo.Platform.Application.ICS.Application.DebugViews.Automation;
using BelreVo.Platform.Application.ICS.Application.DebugViews.Parameters;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using static BelreVo.Platform.Application.ICS.General.FileChooser;
using FileType = BelreVo.Platform.Application.ICS.General.FileChooser.FileType;
using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentInfoCache;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions.Serialization;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;
using BelreVo.Platform.Application.ICS.Model.Utility;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata.Serialization;

using log4net;

using Newtonsoft.Json;

#endregion

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// This class is part of the developer tools.
    /// </summary>
    [PartCreationPolicy( CreationPolicy.Shared )]
    [Export( typeof( IDeveloperToolService ) )]
    internal class DeveloperToolService : IDeveloperToolService
    {
        /// <summary>
        /// The logger instance.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger( typeof( DeveloperToolService ) );

        /// <summary>
        /// A service locator.
        /// </summary>
        private IServiceProvider UiServices { get; set; }

        /// <summary>
        /// The coordinator.
        /// </summary>
        private ICoordinator Coordinator
        {
            // Looked up from UiServices on every access rather than cached, so each call uses
            // whatever coordinator the provider returns at that moment.
            get { return UiServices.GetServiceOrThrow<ICoordinator>(); }
        }

        /// <summary>
        /// The dialog services.
        /// </summary>
        private IDialogServices Dialogs
        {
            // Resolved on each access like Coordinator. It is used by the file helpers for the
            // chooser and for the error message boxes they show.
            get { return UiServices.GetServiceOrThrow<IDialogServices>(); }
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="DeveloperToolService"/> class.
        /// </summary>
        /// <param name="uiServices">
        /// An instance of <see cref="IServiceProvider"/> used to gain access to other services.
        /// </param>
        [ImportingConstructor]
        public DeveloperToolService( [UIServices] IServiceProvider uiServices )
        {
            // Every service lookup in this class goes through this provider, so a null here would
            // make every member fail on first use.
            Contract.Requires( uiServices != null );

            // The cache time, in minutes, starts from the environment setting and can later be
            // changed through the DataCacheTime setter.
            _dataCacheTime = EnvironmentVariable.DataCacheMaxTime;

            // The mode is kept as an int because Interlocked.Exchange has an int overload but none
            // for an enum type. A true DisableDataCache gives DISABLED, and anything else gives
            // ENABLED.
            _dataCacheModeInt = EnvironmentVariable.DisableDataCache ? (int) CacheMode.DISABLED : (int) CacheMode.ENABLED;

            // Assigned after the cache fields, which do not depend on it. Coordinator and Dialogs
            // can only be read once it is set.
            UiServices = uiServices;
        }


        /// <summary>
        /// Saves the active ChartlistDocument to Local Disk
        /// </summary>
        public Task SaveActiveChartlistDocumentToLocalDiskAsync()
        {
            // The active chartlist is written as the chart-list files keep it (JSON); the save
            // dialog offers only that file type.
            return UiServices.GetServiceOrThrow<IChartlistsServices>().GetActiveDocumentAsync()
                             .Then( doc => WriteFileContentToLocalDiskAsync( new[] { FileType.JSON }, ChartlistDocument.ToJson( doc, Newtonsoft.Json.Formatting.Indented ) ) );
        }


        /// <summary>
        /// Exports the chart fql fetches asynchronous.
        /// </summary>
        /// <param name="chart">
        /// The chart.
        /// </param>
        public void ExportAllChartFqlFetchesAsync( ChartProxy chart )
        {
            // A null chart would fail at once on EnsureInitializedAsync below.
            Contract.Requires( chart != null );

            // The chart must be initialized before the aggregator is created. Because the
            // continuation below runs only OnlyOnRanToCompletion, a faulted or canceled
            // initialization exports nothing and shows no message.
            Task chartTask = chart.EnsureInitializedAsync();

            // The caller gets no task back, since the method returns void. Completion and failure
            // of the export are only visible through the dialogs.
            Coordinator.ContinueOnModel( chartTask, () =>
                                                    {
                                                        // The fetcher is resolved inside the continuation,
                                                        // so the lookup happens only once initialization has
                                                        // succeeded.
                                                        DataFetcher dataFetcher =
                                                            UiServices.GetServiceOrThrow<DataFetcher>();

                                                        // aggregate result that recommends the last FullExecution
                                                        // and accumulates all history of DeltaExecution since.
                                                        FqlExecuteSessionAggregator aggregator =
                                                            FqlExecuteSessionAggregator.AggregateSessions( dataFetcher );

                                                        // The aggregator already exists when this update is
                                                        // forced, so the fetches the update triggers happen
                                                        // while it is in place.
                                                        Task forceTask = chart.ForceUpdateAsync();
                                                        // The second continuation also runs only when the
                                                        // forced update ran to completion. If the update
                                                        // faults, the aggregator is neither serialized nor
                                                        // disposed here.
                                                        Coordinator.ContinueOnModel(
                                                            forceTask,
                                                            () =>
                                                            {
                                                                // The aggregator is serialized as it stands once the
                                                                // forced update has finished. Its JSON form is what
                                                                // ends up in the file.
                                                                string serializedData =
                                                                    JsonConvert.SerializeObject( aggregator,
                                                                                                 Formatting.Indented );

                                                                // Disposed only after its content is captured in the
                                                                // string. The write below uses the string alone and
                                                                // no longer needs the aggregator.
                                                                aggregator.Dispose();

                                                                // The returned write task becomes the result of this
                                                                // continuation. The save dialog offers only JSON.
                                                                return
                                                                    WriteFileContentToLocalDiskAsync(
                                                                        new[] { FileType.JSON }, serializedData );
                                                            }, TaskContinuationOptions.OnlyOnRanToCompletion );
                                                    }, TaskContinuationOptions.OnlyOnRanToCompletion );
        }


        /// <summary>
        /// Exports all formula metadatas.
        /// </summary>
        public void ExportAllFormulaMetadataFetchesAsync()
        {
            // The whole dump runs as one scheduled model operation. The method returns void, so
            // nothing waits for the write.
            Coordinator.ScheduleOnModel( () =>
                                         {
                                             // The same cache instance supplies both the key list
                                             // and the metadata for each key.
                                             GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata> cache =
                                                 UiServices.GetServiceOrThrow<GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>>();

                                             // Each formula descriptor currently in the cache
                                             // becomes one entry in the output. An empty cache
                                             // yields an empty Formulas list, not an error.
                                             IEnumerable<FormulaDescriptor> allKeys = cache.DumpAllKeys();

                                             List<FormulaMetadataResponseProtocolSerializationProxy> responses =
                                                 new List<FormulaMetadataResponseProtocolSerializationProxy>();

                                             // Entries are added in the order DumpAllKeys returns
                                             // them.
                                             foreach ( FormulaDescriptor descriptor in allKeys )
                                             {
                                                 // The result is dereferenced without a check below.
                                                 // If GetData returns null for a key, the property
                                                 // reads throw inside the scheduled operation and
                                                 // nothing is written.
                                                 FormulaMetadata metadata =
                                                     cache.GetData( descriptor, false );

                                                 // The proxy fields are filled from the descriptor's
                                                 // transformations and FQL formula and from the
                                                 // cached plot-mode flag, relative base formula and
                                                 // transformed formula. TranformedFormula is the
                                                 // proxy's property name as declared.
                                                 responses.Add( new FormulaMetadataResponseProtocolSerializationProxy
                                                                {
                                                                    BaseFormulaContainsPlotMode =
                                                                        metadata.HasPlotMode,
                                                                    FormulaDescriptor =
                                                                        new FormulaDescriptorSerializationProxy( descriptor.SeriesTransformations, descriptor.FqlFormula ),
                                                                    RelativeBaseFormula =
                                                                        metadata.RelativeBaseFormula,
                                                                    TranformedFormula =
                                                                        metadata.FormulaWithTransformations
                                                                } );
                                             }

                                             // The list is wrapped in an envelope that carries the
                                             // fixed Version string "2.0" next to the Formulas
                                             // array.
                                             string serializedData = JsonConvert.SerializeObject( new FormulasMetadataResponseProtocolSerializationProxy
                                                                                                  {
                                                                                                      Version = "2.0",
                                                                                                      Formulas = responses
                                                                                                  }, Formatting.Indented );

                                             // Written through the shared save helper, which
                                             // offers only JSON.
                                             return
                                                 WriteFileContentToLocalDiskAsync(
                                                     new[] { FileType.JSON }, serializedData );
                                         } );
        }


        /// <summary>
        /// Exports the chart time sales fetches asynchronous.
        /// </summary>
        /// <param name="chart">
        /// The chart.
        /// </param>
        public void ExportAllChartTimeSalesFetchesAsync( ChartProxy chart )
        {
            // Like the FQL export, a null chart would fail at once on EnsureInitializedAsync.
            Contract.Requires( chart != null );

            // Initialization has to finish before the time and sales aggregator starts. A faulted
            // or canceled initialization stops the export silently.
            Task chartTask = chart.EnsureInitializedAsync();

            // Continues only when initialization ran to completion. The method returns void, so
            // callers cannot observe the outcome.
            Coordinator.ContinueOnModel( chartTask, () =>
                                                    {
                                                        // Resolved inside the continuation, after
                                                        // initialization has succeeded.
                                                        DataFetcher dataFetcher =
                                                            UiServices.GetServiceOrThrow<DataFetcher>();

                                                        // aggregate result that recommends the last FullExecution
                                                        // and accumulates all history of DeltaExecution since.
                                                        TimeSalesExecuteAggregator aggregator =
                                                            TimeSalesExecuteAggregator.AggregateExecute( dataFetcher );

                                                        // The aggregator is created before the forced
                                                        // update, so the time and sales requests the update
                                                        // makes occur while it exists.
                                                        Task forceTask = chart.ForceUpdateAsync();

                                                        // Serialization waits for the forced update to run
                                                        // to completion and is skipped if the update faults.
                                                        Coordinator.ContinueOnModel(
                                                            forceTask,
                                                            () =>
                                                            {
                                                                // Captures the aggregator's accumulated content as
                                                                // indented JSON before it is disposed.
                                                                string serializedData =
                                                                    JsonConvert.SerializeObject( aggregator,
                                                                                                 Formatting.Indented );

                                                                // Disposed once its content is in the string. The
                                                                // write below no longer needs it.
                                                                aggregator.Dispose();

                                                                // The write task becomes the continuation's result,
                                                                // and only JSON is offered in the save dialog.
                                                                return
                                                                    WriteFileContentToLocalDiskAsync(
                                                                        new[] { FileType.JSON }, serializedData );
                                                            }, TaskContinuationOptions.OnlyOnRanToCompletion );
                                                    }, TaskContinuationOptions.OnlyOnRanToCompletion );
        }


        /// <summary>
        /// Exports all benchmark resolutions async.
        /// </summary>
        public void ExportAllBenchmarkResolutionsAsync()
        {
            // The dump and the save are scheduled together as one model operation with no task
            // returned to the caller.
            Coordinator.ScheduleOnModel( () =>
                                         {
                                             // The cast uses as, so if the registered service is
                                             // not a BenchmarkResolutionService the expression is
                                             // null and the dump call throws a
                                             // NullReferenceException.
                                             string jsonRepresentation =
                                                 ( UiServices.GetServiceOrThrow<IBenchmarkResolutionService>() as BenchmarkResolutionService )
                                                     .DumpAllCachedBenchmarkResolutions();

                                             // The JSON text from the benchmark service is written
                                             // unchanged.
                                             return
                                                 WriteFileContentToLocalDiskAsync(
                                                     new[] { FileType.JSON }, jsonRepresentation );
                                         } );
        }


        /// <summary>
        /// Loads the template xml from local disk async.
        /// </summary>
        public Task LoadTemplateFromLocalDiskAsync()
        {
            // if there is no path then the dialog was canceled.
            Task<string> loadContentFromDiskTask =
                ReadFileContentFromLocalDiskAsync( new[] { FileType.XML } );

            // Content is turned into a document on the model schedule only when the read task ran
            // to completion. A null content, from a cancelled chooser or a failed read, yields a
            // null document.
            Task<ChartDocument> chartDocumentTask = Coordinator.ContinueOnModel( loadContentFromDiskTask,
                                                                                 fileContent =>
                                                                                 {
                                                                                     // A null result flows on to the UI continuation,
                                                                                     // which then completes as a no-op instead of
                                                                                     // loading.
                                                                                     if ( fileContent == null )
                                                                                         return null;

                                                                                     // Only the chart type read from the template XML is
                                                                                     // applied to the new document. The version info
                                                                                     // comes back from the same call but is not used
                                                                                     // below.
                                                                                     ChartType preloadchartType;
                                                                                     VersionInfo preloadVersionInfo;
                                                                                     // Reads the preload values out of the raw XML before
                                                                                     // the document is built.
                                                                                     TemplatizerUtils.GetPreloadTemplateData( fileContent, out preloadchartType, out preloadVersionInfo );

                                                                                     // The document gets a path of its own with volume
                                                                                     // "*NEW_CHART:", an empty directory, the name
                                                                                     // "ImportedTemplate" and signature ".ICS_CHART", not
                                                                                     // the path of the file that was read.
                                                                                     ChartDocument
                                                                                         newChartDocument =
                                                                                             new ChartDocument( new DocumentInfo( new FilePathInfo { Volume = "*NEW_CHART:", Directory = string.Empty, Name = "ImportedTemplate", Signature = ".ICS_CHART" } ) )
                                                                                             {
                                                                                                 // The raw file text is stored as the template
                                                                                                 // without change. Pretty-printing happens only on
                                                                                                 // the save path.
                                                                                                 ChartType = preloadchartType,
                                                                                                 Template = fileContent
                                                                                             };

                                                                                     // Handed to the UI continuation, which loads it
                                                                                     // through the charts service.
                                                                                     return newChartDocument;
                                                                                 },
                                                                                 TaskContinuationOptions
                                                                                     .OnlyOnRanToCompletion );
            // Loading runs on the UI schedule. A null document returns Tasks.NoOp, so a cancelled
            // dialog finishes without error.
            return Coordinator.ContinueOnUI( chartDocumentTask,
                                             doc => doc == null
                                                        ? Tasks.NoOp
                                                        : UiServices.GetServiceOrThrow<IChartsServices>()
                                                                    .LoadDocumentAsync( doc ),
                                             TaskContinuationOptions.OnlyOnRanToCompletion );
        }


        /// <summary>
        /// Reads a chart document from a local file and saves it to the user's online charts
        /// (the charts service's save asks where).
        /// </summary>
        public Task SaveChartDocumentToOnline()
        {
            // Both plain JSON and ICS_CHART files are accepted. Null content skips the save, and
            // any other content is parsed with ChartDocument.FromJson before it is handed to
            // SaveDocumentAsync.
            return ReadFileContentFromLocalDiskAsync( new[] { FileType.JSON, FileType.ICS_CHART } )
                .Then( fileContent => fileContent == null
                                          ? Tasks.NoOp
                                          : UiServices.GetServiceOrThrow<IChartsServices>().SaveDocumentAsync( ChartDocument.FromJson( fileContent ) ) );
        }

        /// <summary>
        /// Loads the chart document from local disk async.
        /// </summary>
        public Task LoadChartDocumentFromLocalDiskAsync()
        {
            // The chooser offers both JSON and ICS_CHART. Null comes back when the dialog is
            // cancelled or the read fails.
            Task<string> loadContentFromDiskTask =
                ReadFileContentFromLocalDiskAsync( new[] { FileType.JSON, FileType.ICS_CHART } );

            // Parsing runs on the model schedule only when the read ran to completion. Loading is
            // then chained with Then, and a null document becomes Tasks.NoOp.
            return
                Coordinator.ContinueOnModel( loadContentFromDiskTask, fileContent =>
                                                                      {
                                                                          // A null content is passed on as a null document
                                                                          // rather than given to the parser.
                                                                          if ( fileContent == null )
                                                                              return null;

                                                                          // The file text is parsed as a chart document's JSON
                                                                          // form. Only then does the loading step run.
                                                                          return ChartDocument.FromJson( fileContent );
                                                                      },
                                             TaskContinuationOptions.OnlyOnRanToCompletion )
                            .Then( doc =>
                                   doc == null
                                       ? Tasks.NoOp
                                       : UiServices.GetServiceOrThrow<IChartsServices>().LoadDocumentAsync( doc ) );
        }


        /// <summary>
        /// Saves the active chart document template xml before loading to local disk async.
        /// </summary>
        public Task SaveActiveChartDocumentTemplateXmlBeforeLoadingToLocalDiskAsync()
        {
            // Fetched again from the online store by the active document's path, so the template
            // saved is the stored one, not the in-memory state.
            Task<ChartDocument> activeChartDocumentTask = FetchActiveDocumentFromOnlineAsync();

            // The save runs only after the fetched document is available. It writes the document's
            // Template, not the whole document.
            Task saveContentToDiskTask = activeChartDocumentTask.Then( chartDocument =>
                                                                       {
                                                                           // Reformats the template XML for readability before
                                                                           // writing. The document itself is not changed.
                                                                           string prettyPrintXml =
                                                                               TemplatizerUtils.PrettyPrintXml( chartDocument.Template );

                                                                           // Only XML is offered in the save dialog.
                                                                           return
                                                                               WriteFileContentToLocalDiskAsync(
                                                                                   new[] { FileType.XML },
                                                                                   prettyPrintXml );
                                                                       } );

            // The dialog continuation is OnlyOnFaulted, so Exception is non-null whenever it runs.
            // GetBaseException unwraps the aggregate so the message shown is the innermost cause,
            // whether the fetch or the save failed.
            return
                UiServices.GetServiceOrThrow<ICoordinator>().ContinueOnUI( saveContentToDiskTask,
                                                                           () =>
                                                                           UiServices.GetServiceOrThrow<IDialogServices>
                                                                                     ().LaunchInformationDialog(
                                                                                         saveContentToDiskTask
                                                                                             .Exception
                                                                                             .GetBaseException()
                                                                                             .Message ),
                                                                           TaskContinuationOptions.OnlyOnFaulted );
        }


        /// <summary>
        /// Saves the active chart document before loading to local disk async.
        /// </summary>
        public Task SaveActiveChartDocumentJsonBeforeLoadingToLocalDiskAsync()
        {
            // Fetches the stored copy of the active document by its path, the same way the XML
            // export does.
            Task<ChartDocument> activeChartDocumentTask = FetchActiveDocumentFromOnlineAsync();

            // Writes the whole document, unlike the template export, which writes only the
            // Template field.
            Task saveContentToDiskTask = activeChartDocumentTask.Then( chartDocument =>
                                                                       {
                                                                           // ICS_CHART is listed first in the save dialog,
                                                                           // followed by JSON. The content is the document's
                                                                           // pretty-printed JSON.
                                                                           return
                                                                               WriteFileContentToLocalDiskAsync(
                                                                                   new[] { FileType.ICS_CHART, FileType.JSON },
                                                                                   chartDocument.ToPrettyPrintedJson() );
                                                                       } );

            // On a faulted fetch or save, the innermost exception's message is shown in an
            // information dialog. On success this continuation does not run.
            return
                UiServices.GetServiceOrThrow<ICoordinator>()
                          .ContinueOnUI(
                              saveContentToDiskTask, () => UiServices.GetServiceOrThrow<IDialogServices>()

                                                                     .LaunchInformationDialog( saveContentToDiskTask
                                                                                                   .Exception
                                                                                                   .GetBaseException
                                                                                                   ()
                                                                                                   .Message ),
                              TaskContinuationOptions.OnlyOnFaulted );
        }


        /// <summary>
        /// Exports all chart type behaviors.
        /// </summary>
        public Task ExportAllChartTypeBehaviorsAsync()
        {
            // The try covers only the synchronous part: the service lookup, copying the
            // definitions, serialization and starting the write. Failures inside the write task
            // are handled by the write helper's own message box.
            try
            {
                // Copying the definitions into a SortedDictionary orders the JSON by key under the
                // default string comparer, so repeated dumps list behaviors in the same order.
                string ctSerialized = JsonConvert.SerializeObject( new SortedDictionary<string, ChartTypeDefinition>( UiServices.GetServiceOrThrow<IStaticResourceManager>()
                                                                                   .ChartTypeBehaviors.Definitions ), Formatting.Indented );

                // The save dialog offers only JSON.
                return WriteFileContentToLocalDiskAsync( new[] { FileType.JSON }, ctSerialized );
            }
            catch ( Exception e )
            {
                // If we encounter a problem, present a dialog informing the user of the problem.
                return
                    Coordinator.ScheduleOnUI( () =>
                                              Dialogs.LaunchMessageBox( "Dump All Behaviors Failed\n" + e.Message,
                                                                        MessageBoxButton.OK,
                                                                        MessageBoxImage.Hand ) );
            }
        }


        /// <summary>
        /// Creates and saves the state file on a background thread.
        /// </summary>
        public Task ExportApplicationStateAsync()
        {
            // The state is serialized at application level right away, on the calling thread. Only
            // the chooser and the write go through the scheduled helper.
            string state =
                UiServices.GetServiceOrThrow<State>()
                          .GetPrettySerialzedState( SettingsLevel_t.APP_LEVEL );

            // Saved as JSON through the shared save helper.
            return WriteFileContentToLocalDiskAsync( new[] { FileType.JSON }, state );
        }


        /// <summary>
        /// Launches the debug parameter controller.
        /// </summary>
        /// <param name="engine">The engine.</param>
        public void LaunchDebugParameterController( EngineProxy engine )
        {
            // The controller works against the shared parameter registry and the engine it is
            // given.
            DebugParameterController controller =
                new DebugParameterController( UiServices.GetServiceOrThrow<IParameterRegistry>(), engine );

            // The controller's editing session is started with Edit.
            controller.Edit();
        }


        /// <summary>
        /// Switches the automation ID visualizer by delegating to its static Toggle.
        /// </summary>
        public void ToggleAutomationVisualizer()
        {
            // The visualizer's on or off state is kept by AutomationIdVisualizer, not by this
            // service.
            AutomationIdVisualizer.Toggle();
        }


        /// <summary>
        /// Saves the drawing tool default configuration options to local disc async.
        /// </summary>
        public Task SaveDrawingToolConfigurationOptionsToLocalDiscAsync()
        {
            // The default options are read from the configuration service and serialized
            // synchronously before the save dialog appears. The boolean is passed through to the
            // helper as given.
            string defaultConfigurationOptionJson =
                ConfigurationOptionSerializationHelper.SerializeDefaultConfigurationOptions( UiServices.GetServiceOrThrow<IDrawingToolConfigurationOptionService>(), true );

            // Saved through the shared helper, which offers only JSON.
            return WriteFileContentToLocalDiskAsync( new[] { FileType.JSON }, defaultConfigurationOptionJson );
        }


        /// <summary>
        /// Loads the drawig tool default configuration options from local disc async.
        /// </summary>
        public Task LoadDrawingToolConfigurationOptionsFromLocalDiscAsync()
        {
            // get the string, deserialize on the service and return void.
            return ReadFileContentFromLocalDiskAsync( new[] { FileType.JSON, FileType.All } ).Then(
                jsonString =>
                {
                    // A null content from a cancelled or failed read completes without changes.
                    if ( jsonString == null )
                        return Tasks.NoOp;

                    // Parses the text and sets the options as defaults on the service in one call.
                    // Any exception it throws faults the returned task.
                    ConfigurationOptionSerializationHelper.DeserializeConfigurationOptionsAndSetAsDefault( UiServices.GetServiceOrThrow<IDrawingToolConfigurationOptionService>(), jsonString );
                    // Both the cancel path and the applied path finish with the same completed
                    // no-op task.
                    return Tasks.NoOp;
                } );
        }


        /// <summary>
        /// Saves a chartlist from charts in a folder.
        /// </summary>
        public Task SaveChartlistFromSelectedChartFolderAsync()
        {
            // what we want to do here is open a Chart document and then make a
            // Chartlist with all the charts in that chart's parent folder.
            IChartsServices chartServices = UiServices.GetServiceOrThrow<IChartsServices>();

            // the chart Services lets us open
            Task openChart = chartServices.OpenDocumentAsync();

            // The follow-up reads the active chart document, so it waits until the open step has
            // finished. It is skipped when that step was canceled, and an empty task is returned
            // instead.
            return openChart.Then( () => !openChart.IsCanceled ? ProcessNewChartlistFromSelectedChartAsync() : Tasks.NoOp );
        }


        /// <summary>
        /// Gets or sets the DataCacheTime in minutes.
        /// </summary>
        public int DataCacheTime
        {
            // Read without a lock. Reads of an int field are atomic in .NET, so a reader sees
            // either the old or the new value.
            get { return _dataCacheTime; }
            // Replaced atomically so concurrent setters never leave a torn value.
            set { Interlocked.Exchange( ref _dataCacheTime, value ); }
        }


        /// <summary>
        /// Gets or sets the DataCacheMode
        /// </summary>
        public CacheMode DataCacheMode
        {
            // Converts the stored int back to the enum. Any int the setter stored comes back as
            // the same enum value.
            get { return (CacheMode) _dataCacheModeInt; }
            // Stored as the int form of the enum so Interlocked.Exchange can replace it
            // atomically.
            set { Interlocked.Exchange( ref _dataCacheModeInt, (int) value ); }
        }


        /// <summary>
        /// Saves the chart document to a web service as a new document.
        /// </summary>
        /// <returns>returns saveOperationRes</returns>
        private Task<SaveOperationResult> SaveAsFileToOnline( string chartDocumentString )
        {
            // Assigned only in the try block. The catch block returns before it is read.
            Task<SaveOperationResult> SaveAsFileToOnlineTask;
            try
            {
                // Parses directly with JsonConvert rather than through ChartDocument.FromJson,
                // which the other load paths use.
                ChartDocument loadedChartDocument = JsonConvert.DeserializeObject<ChartDocument>( chartDocumentString );

                SaveAsFileToOnlineTask =
                    UiServices.GetServiceOrThrow<IChartsServices>()
                              .SaveAsDocumentAsync( loadedChartDocument );
            }
            catch ( Exception e )
            {
                // Parse or lookup errors are logged with the exception before the user sees a
                // message box.
                Log.Error( "Could not save local document to online document store", e );
                // The message box does not include the exception text, only a fixed message.
                UiServices.GetServiceOrThrow<IDialogServices>()
                          .LaunchMessageBox( "Could not save local document to online document store",
                                             MessageBoxButton.OK, MessageBoxImage.Hand );
                // On failure the method returns null instead of a faulted task, so a caller must
                // check for null before continuing on the result.
                return null;
            }

            // On success the save-as task from the charts service is returned as is.
            return SaveAsFileToOnlineTask;
        }



        /// <summary>
        /// Gets the active document from web service.
        /// </summary>
        /// <returns>The active chart document from the web service</returns>
        private Task<ChartDocument> FetchActiveDocumentFromOnlineAsync()
        {
            // One service instance is used both to find the active document and to fetch the
            // stored copy.
            IChartsServices chartServices = UiServices.GetServiceOrThrow<IChartsServices>();

            return
                chartServices.GetActiveChartDocumentAsync()
                             .Then(
                                 chartDocument =>
                                 {

                                     // The active document is used only for its GUI file path. It
                                     // is wrapped as a single-document path for the fetch.
                                     ChartDocumentFilePath singlePath = ChartDocumentFilePath.SinglePath( chartDocument.DocumentInfo.GuiFilePathInfo );

                                     // The result is whatever GetChartDocumentAsync returns for
                                     // that path, which replaces the in-memory active document in
                                     // both export methods.
                                     return
                                         chartServices.GetChartDocumentAsync( singlePath, true );
                                 } );
        }


        /// <summary>
        /// Reads the file content from local disk async.
        /// </summary>
        /// <returns>The content of the file.</returns>
        private Task<string> ReadFileContentFromLocalDiskAsync( IEnumerable<FileType> fileTypes )
        {
            // A null list would reach the file chooser in the scheduled operation.
            Contract.Requires( fileTypes != null );

            // Showing the chooser and reading the file both happen inside one UI-scheduled
            // operation, so the result is known only when that operation finishes.
            return Coordinator.ScheduleOnUI( () =>
                                             {
                                                 // The chooser opens in Open mode and offers only the
                                                 // given file types.
                                                 string fileName = Dialogs.LaunchFileChooser( fileTypes, DialogType.Open );
                                                 // A null or empty file name, as when the dialog is
                                                 // dismissed, yields null content. Every caller
                                                 // treats null as a no-op.
                                                 if ( String.IsNullOrEmpty( fileName ) )
                                                     return null;

                                                 // Read the contents of the file into a string
                                                 try
                                                 {
                                                     // File.ReadAllText reads the whole file into one
                                                     // string, detecting a byte order mark and otherwise
                                                     // decoding as UTF-8.
                                                     return File.ReadAllText( fileName );
                                                 }
                                                 catch ( Exception e )
                                                 {
                                                     // A read failure is shown in a message box with the
                                                     // exception text and not rethrown, so the returned
                                                     // task still completes successfully.
                                                     Dialogs.LaunchMessageBox( "Read File Failed\n" + e.Message, MessageBoxButton.OK, MessageBoxImage.Hand );
                                                     // Null here looks the same to callers as a cancelled
                                                     // dialog.
                                                     return null;
                                                 }
                                             } );
        }


        /// <summary>
        /// Writes the file content to local disk async.
        /// </summary>
        /// <param name="fileTypes">The file types.</param>
        /// <param name="fileContent">Content of the file.</param>
        private Task WriteFileContentToLocalDiskAsync( IEnumerable<FileType> fileTypes, string fileContent )
        {
            // A null list would reach the file chooser inside the scheduled operation.
            Contract.Requires( fileTypes != null );
            // Callers must supply serialized content. An empty string is allowed and produces an
            // empty file.
            Contract.Requires( fileContent != null );

            // The chooser and the write run together as one UI-scheduled operation. The returned
            // task completes when both are done or skipped.
            return Coordinator.ScheduleOnUI( () =>
                                             {
                                                 // The chooser opens in Save mode and offers only the
                                                 // given file types.
                                                 string fileName = Dialogs.LaunchFileChooser( fileTypes, DialogType.Save );
                                                 // With no file name chosen, nothing is written and
                                                 // the task still completes normally.
                                                 if ( String.IsNullOrEmpty( fileName ) )
                                                     return;

                                                 // Write the string into the file
                                                 try
                                                 {
                                                     // File.WriteAllText creates the file or overwrites
                                                     // an existing one, writing UTF-8 without a byte
                                                     // order mark.
                                                     File.WriteAllText( fileName, fileContent );
                                                 }
                                                 catch ( Exception e )
                                                 {
                                                     // Write errors are reported in a message box and
                                                     // swallowed, so callers see a successful task even
                                                     // when nothing was written.
                                                     Dialogs.LaunchMessageBox( "Write File Failed\n" + e.Message, MessageBoxButton.OK, MessageBoxImage.Hand );
                                                 }
                                             } );
        }


        /// <summary>
        /// Process the new chartlist from selected chart async.
        /// </summary>
        private Task ProcessNewChartlistFromSelectedChartAsync()
        {
            // All three services are resolved up front and captured by the nested continuations
            // below.
            IChartsServices chartServices = UiServices.GetServiceOrThrow<IChartsServices>();
            // Its CreateNewDocumentAsync and SaveDocumentAsync produce and store the chartlist.
            IChartlistsServices chartlistServices = UiServices.GetServiceOrThrow<IChartlistsServices>();
            // Supplies folder listings. The same service is resolved again inside
            // GetFilesFromFolder for the subfolders.
            IDocumentInfoManager documentInfoService = UiServices.GetServiceOrThrow<IDocumentInfoManager>();

            // The active chart, which is the one just opened, decides which folder is flattened.
            return chartServices.GetActiveChartDocumentAsync().Then( document =>
                                                                     {
                                                                         // The chartlist task is started but not returned.
                                                                         // The outer continuation returns Tasks.NoOp at once,
                                                                         // so the caller's task can complete before the
                                                                         // chartlist is created or saved.
                                                                         chartlistServices.CreateNewDocumentAsync().Then( newChartlistDocument =>
                                                                                                        {
                                                                                                            // we have a new chartlist we can use.
                                                                                                            if ( newChartlistDocument == null )
                                                                                                                return Tasks.NoOp;

                                                                                                            // Only the directory and volume of the chart's path
                                                                                                            // are copied, which gives the path of its parent
                                                                                                            // folder with no file name.
                                                                                                            FilePathInfo chartFilePath =
                                                                                                                new FilePathInfo
                                                                                                                {
                                                                                                                    Directory = document.DocumentInfo.GuiFilePathInfo
                                                                                                                                        .Directory,
                                                                                                                    Volume =
                                                                                                                        document.DocumentInfo.GuiFilePathInfo.Volume
                                                                                                                };

                                                                                                            // The folder listing is read with invalidateCache
                                                                                                            // set to false.
                                                                                                            FolderContent folderContent = 
                                                                                                                 documentInfoService.GetFolderContents(chartFilePath, invalidateCache: false);

                                                                                                            // Collecting, filtering and saving run as one
                                                                                                            // coordinator operation labeled
                                                                                                            // "CreateFlattenedChartList".
                                                                                                            UiServices.GetServiceOrThrow<ICoordinator>().ScheduleOperation( ()=>
                                                                                                                        {
                                                                                                                            // The list gathers the files directly in the folder
                                                                                                                            // first and then, folder by folder, every file in
                                                                                                                            // its subtree.
                                                                                                                            var allItems = new List<OnlineFileInfo>();
                                                                                                                            // The chart's own folder contributes its files
                                                                                                                            // before any subfolder does.
                                                                                                                            allItems.AddRange( folderContent.GetAllFiles() );
                                                                                                                            // Each subfolder is walked in full by
                                                                                                                            // GetFilesFromFolder before the next one is visited.
                                                                                                                            foreach ( FilePathInfo folder in folderContent.Folders )
                                                                                                                            {
                                                                                                                                // Adds the complete contents of that subfolder's
                                                                                                                                // tree, at any depth.
                                                                                                                                allItems.AddRange( GetFilesFromFolder(folder) );
                                                                                                                            }

                                                                                                                            // Only entries whose signature is exactly
                                                                                                                            // ".ICS_CHART" become charts. The comparison is
                                                                                                                            // ordinal and case-sensitive, so other file types
                                                                                                                            // are left out.
                                                                                                                            newChartlistDocument.AddCharts(
                                                                                                                                                            allItems
                                                                                                                                                            .Where( (fc)=> fc.GuiFilePathInfo.Signature == ".ICS_CHART")
                                                                                                                                                            .Select((fc)=>fc.GuiFilePathInfo));
                                                                    
                                                                                                                            
                                                                                                                                // The filled chartlist is saved through the
                                                                                                                                // chartlist service. Its returned task is not
                                                                                                                                // awaited inside the operation.
                                                                                                                                chartlistServices.SaveDocumentAsync(
                                                                                                                                                                    newChartlistDocument );
                                                                                                                        }, OperationBehavior.None, "CreateFlattenedChartList");

                                                                                                            // Returned as soon as the operation is scheduled,
                                                                                                            // without waiting for the save.
                                                                                                            return Tasks.NoOp;
                                                                                                        } );

                                                                         // Returned right away, independent of the chartlist
                                                                         // work started above.
                                                                         return Tasks.NoOp;
                                                                     } );
        }



        /// <summary>
        /// Gets the files from folder.
        /// </summary>
        /// <returns>the files in the folder</returns>
        private IEnumerable<OnlineFileInfo> GetFilesFromFolder( FilePathInfo folder )
        {
            // A null folder would be passed on to GetFolderContents.
            Contract.Requires( folder != null );
            // Resolved again on each recursive call.
            IDocumentInfoManager documentInfoService =
                UiServices.GetServiceOrThrow<IDocumentInfoManager>();	
            // Each call builds its own list, which the caller appends to its own.
            List<OnlineFileInfo> allItems =
                            new List<OnlineFileInfo>();

            // Read with invalidateCache set to false, like the top-level listing.
            FolderContent folderContent = documentInfoService.GetFolderContents( folder, 
                                                                                 invalidateCache:false );
            // The folder's own files come before those of its subfolders.
            allItems.AddRange( folderContent.GetAllFiles() );
            // Recursion descends depth-first. For folder A holding file a1 and subfolder B holding
            // file b1, the result is [a1, b1].
            foreach ( FilePathInfo f in folderContent.Folders )
            {
                // Each level appends the full subtree of one subfolder before it moves to the
                // next.
                allItems.AddRange( GetFilesFromFolder( f ) );
            }
            // The list holds every file at any depth below the folder, in depth-first order.
            return allItems;
        }


        /// <summary>
        /// This property backs the <see cref="DataCacheTime"/> property used to manage the IDataFetcher.  This property should 
        /// never be directly written to, but instead use Interlocked.Exchange.
        /// </summary>
        private int _dataCacheTime;

        /// <summary>
        /// This property backs the <see cref="DataCacheMode"/> property used to manage the IDataFetcher.  This property should 
        /// never be directly written to, but instead use Interlocked.Exchange.
        /// </summary>
        private int _dataCacheModeInt;
    }
}

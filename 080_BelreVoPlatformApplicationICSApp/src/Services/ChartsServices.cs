using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

using BelreVo.Platform.Application.ICS.Application.Logging;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.TDI;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.Core.Services;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.EaTorvozoService;
using static BelreVo.Platform.Application.ICS.General.FileChooser;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;

using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Documents;

using BelreVo.Platform.Application.ICS.Model.SYVAREL;

using BelreVo.Platform.Application.ICS.Model.Proxies;

using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;

using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Service;

using GalaSoft.MvvmLight.Messaging;
using log4net;
using Newtonsoft.Json;
using BelreVo.Utilities.Atlas;

using FileType = BelreVo.Platform.Application.ICS.General.FileType;
using ChooserFileType = BelreVo.Platform.Application.ICS.General.FileChooser.FileType;
using LoggingConstants = BelreVo.Platform.Application.ICS.Application.Logging.LoggingConstants;


namespace BelreVo.Platform.Application.ICS.Application.Services {
    /// <summary>
    /// Manages interactions between the UI and the model that involve creating, opening, activating, etc. charts.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(IChartsServices))]
    public sealed partial class ChartsServices : IChartsServices, IDisposable {
        #region Construction

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartsServices"/> class.
        /// </summary>
        /// <param name="uiServices">The UI services provider.</param>
        /// <param name="modelServices">The model services provider.</param>
        /// <param name="state">Current state of the controller.</param>
        /// <param name="chartsMgr">The manager for accessing chart documents</param>
        /// <exception cref="ArgumentNullException">
        /// If <paramref name="uiServices"/> is <c>null</c>.
        /// If <paramref name="modelServices"/> is <c>null</c>.
        /// If <paramref name="state"/> is <c>null</c>.
        /// If <paramref name="chartsMgr"/> is <c>null</c>.
        /// </exception>
        [ImportingConstructor]
        public ChartsServices([UIServicesAttribute] IServiceProvider uiServices,
                              [ModelServicesAttribute] IServiceProvider modelServices,
                              ControllerStateWrapper state,
                              ChartDocumentsManager chartsMgr) {
            if (uiServices == null) {
                throw new ArgumentNullException("uiServices");
            }

            if (modelServices == null) {
                throw new ArgumentNullException("modelServices");
            }

            if (state == null) {
                throw new ArgumentNullException("state");
            }

            if (chartsMgr == null) {
                throw new ArgumentNullException("chartsMgr");
            }

            _coordinator = uiServices.GetServiceOrThrow<ICoordinator>();
            _dialogServices = uiServices.GetServiceOrThrow<IDialogServices>();
            _chartsMgr = chartsMgr;

            _UIServices = uiServices;
            _ModelServices = modelServices;
            _state = state;

            _tabService = _UIServices.GetServiceOrThrow<IChartTabService>();

            _bindableProperties = _UIServices.GetServiceOrThrow<BindableInstancePropertiesService>();

            // Initialization of the documents manager is queued on the model side rather than run
            // here, so subscribing to its events happens on the thread that owns it; the
            // constructor returns before that subscription is in place.
            _coordinator.ScheduleOnModel(() => InitializeChartsManager(chartsMgr));

            // The callback registered here is undone only through Dispose, so the service keeps
            // receiving SuppressProcessing start notifications until it is disposed.
            _disposables = new CompositeDisposable(_UIServices
                                                          .GetServiceOrThrow<IOperationManager>()
                                                          .RegisterBehaviorCallback(OperationBehavior.None,
                                                                                    OnResetsChartOperationStart));
        }
        #endregion

        #region View Level Chart operations
        /// <summary>
        /// Generates a new chart document to replace the current chart document,
        /// executing the newChartAction that performs the creation of the new document and
        /// substitutes the document associated with the active tab, loading or reusing an
        /// existing loaded tab if one is found.
        /// </summary>
        /// <param name="newChartAction">
        /// The action that creates the new chart document upon execution
        /// </param>
        /// <param name="fromSyvarel"> True if opening template from Syvarel, false otherwise</param>
        /// <param name="tabLocation">If the new chart should be in the active tab or a new tab</param>
        /// <remarks>
        /// This method is private because its signature is subject to change,
        /// its completion signal only indicates the new chart document was received by the ChartDocumentManager
        /// completing before the UI chart is actually updated.
        /// </remarks>
        private Task<bool> NewDocumentAsyncImpl(Action newChartAction, bool fromSyvarel, NewTabOptions tabLocation) {
            Contract.Requires(newChartAction != null);

            // The target tab is picked and activated on the calling side before the model
            // operation is scheduled; passing an empty path means no existing tab is matched by
            // chart, so the choice falls to tabLocation and the lock rules in GetTargetTab.
            IChartTab activeTab = GetTargetTab(FilePathInfo.Empty, tabLocation);
            // Starts as Success and is only overwritten when creation throws a FormatException, so
            // the UI continuation reports success unless that specific failure occurred.
            Model.DocumentsManager.DocumentLoadResult loadResult = Model.DocumentsManager.DocumentLoadResult.Success;

            // The closure writes loadResult on the model side and the continuation reads it on the
            // UI side; the read is only valid because the continuation runs after this operation
            // has completed.
            var task = _coordinator.ScheduleOperation(() => {
                                                          try {
                                                              newChartAction();
                                                          }
                                                          catch (FormatException e) {
                                                              loadResult = Model.DocumentsManager.DocumentLoadResult.Failure(e);
                                                          }
                                                              // If we come from SyvaRel, we should throw any exception containing a more detailed reason for the failure.
                                                          catch (Exception ex) {
                                                              // Callers coming from Syvarel get the failure wrapped
                                                              // in SyvarelException with the original as inner
                                                              // exception; all other callers see the original
                                                              // exception rethrown with its stack intact.
                                                              if (fromSyvarel) {
                                                                  throw new SyvarelException(ex.Message, ex);
                                                              }
                                                              throw;
                                                          }

                                                          // Whatever document is active after the action ran,
                                                          // including the previous one if creation failed with
                                                          // a FormatException, is the path handed to the UI
                                                          // continuation.
                                                          return _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo;
                                                      },
                                                      OperationBehavior.None, "New Chart");
            var nextTask = _coordinator.ContinueOnUI(task, (path) => {
                                                               // The tab is pointed at the path the manager
                                                               // actually ended up with, which can differ from the
                                                               // one requested.
                                                               _tabService.SetChart(activeTab, path);
                                                               NotifyResult(_chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo, loadResult);
                                                               return loadResult.Succeeded;
                                                           }, TaskContinuationOptions.OnlyOnRanToCompletion);
            return nextTask;
        }

        /// <summary>
        /// Generates a new chart document with the specified chart type to replace the current
        /// chart document, activating the currently active tab and substituting the
        /// document associated with it.
        /// </summary>
        /// <param name="chartName">The name to be associated with the new chart</param>
        /// <param name="chartType">The type of chart to be created</param>
        /// <param name="fromSyvarel"> True if opening template from Syvarel, false otherwise</param>
        /// <param name="tabLocation">If the new chart should be in the active tab or a new tab</param>
        /// <remarks>
        /// Its completion signal only indicates the new chart document was received by the ChartDocumentManager
        /// completing before the UI chart is actually updated.
        /// </remarks>
        public Task<bool> NewDocumentAsync(string chartName, ChartType chartType, bool fromSyvarel = false, NewTabOptions tabLocation = NewTabOptions.CurrentTab) {
            return NewDocumentAsyncImpl(() => {
                                            _chartsMgr.NewDocument(chartName, chartType);
                                        }, fromSyvarel, tabLocation);
        }

        /// <summary>
        /// Generates a new chart document from the template at the specified file path to replace
        /// the current chart document, activating the currently active tab and substituting the
        /// document associated with it.
        /// </summary>
        /// <param name="chartName"> The name to be associated with the new chart </param>
        /// <param name="chartDocumentFilePath">The path to the chart to open (and possibly the working copy of the chart)</param>
        /// <param name="fromSyvarel"> True if opening template from Syvarel, false otherwise</param>
        /// <param name="tabLocation">If the new chart should be in the active tab or a new tab</param>
        /// <remarks>
        /// Its completion signal only indicates the new chart document was received by the ChartDocumentManager
        /// completing before the UI chart is actually updated.
        /// </remarks>
        /// <exception cref="ArgumentNullException">If <paramref name="chartDocumentFilePath"/> is null</exception>
        public Task<bool> NewDocumentFromExistingAsync(string chartName,
                                                       ChartDocumentFilePath chartDocumentFilePath,
                                                       bool fromSyvarel = false,
                                                       NewTabOptions tabLocation = NewTabOptions.CurrentTab) {
            return NewDocumentAsyncImpl(() => {
                                            _chartsMgr.NewDocumentFromExistingChart(chartName, chartDocumentFilePath);
                                        }, fromSyvarel, tabLocation);
        }

        /// <summary>
        /// Generates a new chart document from the specified chart document to replace the current chart document,
        /// activating the currently active tab and substituting the document associated with it.
        /// </summary>
        /// <param name="chartName">The name to be associated with this chart</param>
        /// <param name="chartDoc">The document that will be copied exactly to create the new document</param>
        /// <param name="fromSyvarel"> True if opening template from Syvarel, false otherwise</param>
        /// <param name="tabLocation">If the new chart should be in the active tab or a new tab</param>
        /// <remarks>
        /// Its completion signal only indicates the new chart document was received by the ChartDocumentManager
        /// completing before the UI chart is actually updated.
        /// </remarks>
        /// <exception cref="ArgumentNullException">If <paramref name="chartDoc"/> is null</exception>
        public Task<bool> NewDocumentFromExistingAsync(string chartName, ChartDocument chartDoc, bool fromSyvarel = false, NewTabOptions tabLocation = NewTabOptions.CurrentTab) {
            return NewDocumentAsyncImpl(() => {
                                            _chartsMgr.NewDocumentFromExistingChart(chartName, chartDoc);
                                        }, fromSyvarel, tabLocation);
        }

        /// <summary>
        /// Indicate if a chart exists by filename on the ICS disk.
        /// </summary>
        /// <param name="paths">Names of charts to test for existence</param>
        /// <returns> true if the the file exists</returns>
        public Task<IDictionary<FilePathInfo, bool>> DocumentsExist(IEnumerable<FilePathInfo> paths) {
            return _coordinator.ScheduleOnModel(() => {
                                                    // An empty input returns an empty dictionary without
                                                    // contacting the file service; paths is enumerated
                                                    // again below, so a lazily produced sequence is
                                                    // evaluated twice.
                                                    if (!paths.Any()) return new Dictionary<FilePathInfo, bool>();

                                                    IServiceProtocol<FilesExistResponse> protocol = _ModelServices.GetServiceOrThrow<IServiceProtocolFactory>().CreateProtocol<FilesExistResponse>();
                                                    FilesExistRequest request = new FilesExistRequest(paths);
                                                    return FilesExistResponse.DeserializeFilesResponse(protocol.Execute(request).Files);
                                                });
        }

        /// <summary>
        /// Opens an economic analysis document via the BelreVo FileChooser dialog box and hands it
        /// to the external helper program.
        /// </summary>
        public Task OpenEconDocumentAsync() {
            // Assigned on the UI side and read by the model continuation; the model step relies on
            // the dialog task having completed first.
            IFileDialogResponse response = null;
            var task = _coordinator.ScheduleOnUI(() => {
                                                     response = _dialogServices.LaunchOpenDialog(FileType.ECON);
                                                 });

            // The whole request is skipped if the dialog step faults, because of
            // OnlyOnRanToCompletion.
            var nextTask = _coordinator.ContinueOnModel(task, () => {
                                                            LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.ChartOps,
                () => new { operation = "Econ" } );

                                                            if (response == null || response.Status != IcsServiceStatus.Success) {
                                                                return;
                                                            }

                                                            EaServiceTorvozoProtocolFactory protocolServiceFactory = _ModelServices.GetServiceOrThrow<EaServiceTorvozoProtocolFactory>();
                                                            EaServiceOpenChartRequest request = EaServiceOpenChartRequest.CreatePostRequest();
                                                            // The chosen path is sent as-is once the dialog has
                                                            // returned OK.
                                                            request.Chart = response.FilePath.ToString();

                                                            var protocol = protocolServiceFactory.CreateProtocol<EaServiceOpenChartResponse>();
                                                            var r = protocol.Execute(request);

                                                            // On OK the returned link is passed as the command
                                                            // line argument to the helper program located in the
                                                            // program directory.
                                                            if (r.Status == EaServiceStatus.Success) {
                                                                string fileUpPath = FileLocations.ProgramDir;
                                                                // The helper's executable name depends on the
                                                                // bitness of the current process, so a 64-bit
                                                                // process launches the 64-bit build and a 32-bit
                                                                // process the other.
                                                                if (Environment.Is64BitProcess) {
                                                                    fileUpPath = System.IO.Path.Combine(fileUpPath, "SYVAREL_X64.EXE");
                                                                } else {
                                                                    fileUpPath = System.IO.Path.Combine(fileUpPath, "SYVAREL.EXE");
                                                                }
                                                                System.Diagnostics.Process.Start(fileUpPath, r.ResponseData.Link);
                                                            } else if (r.Visibility == MessageVisibility.LogAndError) {
                                                                var err = new Exception(r.Message);
                                                                _dialogServices.LaunchDocumentErrorHandlingDialog(response.FilePath, err);
                                                            }
                                                        }, TaskContinuationOptions.OnlyOnRanToCompletion);

            return nextTask;
        }


        /// <summary>
        /// Opens a document via the BelreVo FileChooser dialog box and, if successful,
        /// substitutes the chart for the active tab and  any existing session configuration for
        /// the chart defined by its properties and the chart definition from the document.
        /// </summary>
        public Task OpenDocumentAsync() {
            LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.ChartOps,
                () => new { operation = "Standard" } );

            IFileDialogResponse response = null;
            var task = _coordinator.ScheduleOnUI(() => {
                                                     response = _dialogServices.LaunchOpenDialog(FileType.CHART);
                                                     // Marking the chosen file as the default only
                                                     // records a new ChartDocument for it as the initial
                                                     // document; that assignment is queued on the model
                                                     // side and is not awaited by the rest of this flow.
                                                     if (response.Status == IcsServiceStatus.Success && response.UseDocumentAsDefault) {
                                                         _coordinator.ScheduleOnModel(() => {
                                                                                          var doc = new ChartDocument(new Model.Documents.DocumentInfo(response.FilePath));
                                                                                          _state.InitialChartDocument = doc;
                                                                                      });
                                                     }
                                                 });

            // Set on the model side, then reused on the UI side to hold the dialog's answer; the
            // two uses are ordered by the task chain.
            bool needToPrompt = false;

            var modelTask1 = _coordinator.ContinueOnModel(task, () => {
                                                              if (response.Status == IcsServiceStatus.Success) {
                                                                  // A prompt is needed only when the manager already
                                                                  // holds a cached copy of the chosen file, so the
                                                                  // user can decide whether to reload it.
                                                                  needToPrompt = _chartsMgr.IsDocumentCached(response.FilePath);
                                                              }
                                                          }, TaskContinuationOptions.OnlyOnRanToCompletion);

            // Stays None unless the reload dialog is shown and fills it through its out parameter.
            OpenDocumentOptions reload = OpenDocumentOptions.None;

            var uiTask1 = _coordinator.ContinueOnUI(modelTask1, () => {
                                                            if (needToPrompt) {
                                                                needToPrompt = _dialogServices.LaunchReloadTemplateDialog(response.FilePath, out reload);
                                                            }
                                                        }, TaskContinuationOptions.OnlyOnRanToCompletion);

            // Then chains the returned task, so the caller's task completes when the open itself
            // completes, not when the dialog closes.
            var uiTask2 = uiTask1.Then(() => {
                                           if (response.Status == IcsServiceStatus.Success) {
                                               return OpenDocumentAsync(ChartDocumentFilePath.SinglePath(response.FilePath),reload);
                                           }
                                           if (response.Status == IcsServiceStatus.Cancel) {
                                               // A task created with an already-cancelled token is
                                               // in the Canceled state, letting callers tell a user
                                               // cancel apart from a plain no-op.
                                               return new Task(() => { }, new CancellationToken(true));
                                           }
                                           // Statuses other than OK and Canceled end the flow
                                           // without opening anything.
                                           return Tasks.NoOp;
                                       });
            return uiTask2;

        }

        /// <summary>
        /// Lets the user choose a local file and writes the specified content to it.
        /// </summary>
        /// <param name="file">The content to write</param>
        /// <param name="fileTypes">The file types offered by the file chooser</param>
        /// <returns>True if the file was written, false otherwise.</returns>
        private bool WriteFileToLocalDisk(string file, IEnumerable<ChooserFileType> fileTypes) {
            string path = _dialogServices.LaunchFileChooser(fileTypes, DialogType.Save);
            // A null or empty path from the chooser means the user backed out; nothing is written
            // and false is returned.
            if (string.IsNullOrEmpty(path)) {
                return false;
            }

            try {
                // StreamWriter creates the file or overwrites an existing one entirely.
                using (var writer = new StreamWriter(path)) {
                    writer.Write(file);
                }
            }
            catch (Exception e) {
                _dialogServices.LaunchMessageBox("Write File Failed\n" + e.Message, MessageBoxButton.OK, MessageBoxImage.Hand);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Lets the user choose a local file and writes the chart document to it, as the chart files keep it (JSON).
        /// </summary>
        private void WriteChartDocumentToLocalDisk(ChartDocument document) {
            WriteFileToLocalDisk(Newtonsoft.Json.JsonConvert.SerializeObject(document, Newtonsoft.Json.Formatting.Indented), new[] { ChooserFileType.ICS_CHART });
        }

        /// <summary>
        /// Writes the currently active chart document to a local file chosen by the user.
        /// </summary>
        public void SaveChartDocumentToLocalDisk() {
            // The write runs on the UI side because it opens a file chooser; it is skipped if
            // fetching the active document faults or is cancelled.
            _UIServices.GetServiceOrThrow<ICoordinator>()
                       .ContinueOnUI<ChartDocument>(GetActiveChartDocumentAsync(),
                                                    WriteChartDocumentToLocalDisk,
                                                    TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Writes the template of the specified chart as formatted XML to a local file chosen by the user.
        /// </summary>
        /// <param name="chart">The chart whose template is written</param>
        /// <param name="wantsActiveGraph">Whether the template should be taken from the active graph</param>
        public void SaveChartTemplateToLocalDisk(ChartProxy chart, bool wantsActiveGraph) {
            Contract.Requires(null != chart);

            _UIServices.GetServiceOrThrow<ICoordinator>()
                       .ContinueOnUI<string>(chart.GetTemplateAsync(wantsActiveGraph), chartXML => {
                                                 // The template is pretty-printed before it is
                                                 // written, so the saved file is formatted, not the
                                                 // raw template text.
                                                 chartXML = TemplatizerUtils.PrettyPrintXml(chartXML);
                                                 WriteFileToLocalDisk(chartXML, new[] { ChooserFileType.XML });
                                             }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Writes the current chart type behavior of the specified chart as JSON to a local file chosen by the user.
        /// </summary>
        /// <param name="chart">The chart whose behavior is written</param>
        public void SaveChartBehaviorToLocalDisk(ChartProxy chart) {
            Contract.Requires(null != chart);

            _UIServices.GetServiceOrThrow<ICoordinator>()
                       .ContinueOnUI<ChartTypeDefinition>(chart.GetCurrentBehaviorDefintion(), behavior => {
                                                              // Behaviors are written as indented JSON, the same
                                                              // format LoadChartTypeBehavior reads back.
                                                              WriteFileToLocalDisk(JsonConvert.SerializeObject(behavior, Formatting.Indented),
                                                                                   new[] { ChooserFileType.JSON });
                                                          }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Reads a chart type behavior from a local file chosen by the user and registers it under the file's name.
        /// </summary>
        public void LoadChartTypeBehavior() {
            string path = _dialogServices.LaunchFileChooser(new[] { ChooserFileType.JSON }, DialogType.Open);
            // A null or empty path means the user cancelled the chooser.
            if (string.IsNullOrEmpty(path)) {
                return;
            }

            try {
                using (var reader = new StreamReader(path)) {
                    ChartTypeDefinition definition = JsonConvert.DeserializeObject<ChartTypeDefinition>(reader.ReadToEnd());
                    // The behavior is registered under the file name without its extension, so the
                    // same definition loaded from two files with different names becomes two
                    // entries.
                    string name = System.IO.Path.GetFileNameWithoutExtension(path);
                    // GetService, not GetServiceOrThrow, is used here; any exception from this
                    // line, including a missing service, falls into the catch below and is shown
                    // as a load failure.
                    _UIServices.GetService<IStaticResourceManager>().ChartTypeBehaviors.AddChartTypeDefinition(name, definition);
                }
            }
            catch (Exception e) {
                _dialogServices.LaunchMessageBox("Load ChartType Behavior Failed\n" + e.Message, MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        /// <summary>
        /// Opens a new chart document replacing the content in the active tab and
        /// substituting the chart definition for the document.
        /// </summary>
        /// <param name="chartDoc">The new chart document to open and activate</param>
        /// <param name="options">Options indicating if we should reload the document</param>
        /// <param name="fromSyvarel"> True if opening template from Syvarel, false otherwise</param>
        /// <exception cref="ArgumentNullException">If <paramref name="chartDoc"/> is <c>null</c>.</exception>
        /// <exception cref="ArgumentException">If <paramref name="chartDoc"/> contains an empty path.</exception>
        public Task<bool> OpenDocumentAsync(ChartDocument chartDoc, OpenDocumentOptions options, bool fromSyvarel = false) {
            // Both null and an empty path are rejected by this single check.
            Contract.Requires(chartDoc != null && !chartDoc.HasEmptyPath(), "chartDoc != null && !chartDoc.HasEmptyPath()");
            // Only the GUI path of the given document is used, so no working path takes part and
            // the working-copy fallback in the implementation never applies to this overload.
            ChartDocumentFilePath chartDocumentFilePath = ChartDocumentFilePath.SinglePath(chartDoc.DocumentInfo.GuiFilePathInfo);

            return _ModelServices.GetServiceOrThrow<ILoggingService>().CreateLogger(LoggingConstants.OpenChart)
                .TimeTaskAndFlush(LoggingConstants.OverallTime,
                                  () => OpenDocumentAsyncImpl(chartDoc,
                                                              chartDocumentFilePath,
                                                              options,
                                                              fromSyvarel));

        }

        /// <summary>
        /// Opens a new chart document replacing the content in the active tab and
        /// substituting the chart definition for the document.
        /// </summary>
        /// <param name="chartDocumentFilePath">Contains the file path of the chart document to open and possibly reload</param>
        /// <param name="options">Values that affect loading the chart.</param>
        /// <param name="fromSyvarel"> True if opening template from Syvarel, false otherwise</param>
        public Task<bool> OpenDocumentAsync(ChartDocumentFilePath chartDocumentFilePath, OpenDocumentOptions options, bool fromSyvarel = false) {
            return _ModelServices.GetServiceOrThrow<ILoggingService>().CreateLogger(LoggingConstants.OpenChart)
                .TimeTaskAndFlush(LoggingConstants.OverallTime,
                                  () => OpenDocumentAsyncImpl(ChartDocument.Empty,
                                                              chartDocumentFilePath,
                                                              options,
                                                              fromSyvarel));

        }

        /// <summary>
        /// Opens a chart document replacing the content in the active tab and substituting the
        /// chart definition for the document either opening the chart stored at the user's GUI path OR opening the
        /// working copy.  In the event the working copy cannot be found, the user chart will be opened instead.
        /// If that fails too, the default chart is opened.
        /// </summary>
        /// <param name="chartDoc">The chart document to open and activate</param>
        /// <param name="chartDocumentFilePath">Contains the file path of the chart document to open and possibly reload</param>
        /// <param name="options">Values that affect loading the chart.</param>
        /// <param name="fromSyvarel"> True if opening template from Syvarel, false otherwise</param>
        private Task<bool> OpenDocumentAsyncImpl(ChartDocument chartDoc, ChartDocumentFilePath chartDocumentFilePath, OpenDocumentOptions options, bool fromSyvarel = false) {
            Contract.Requires(chartDoc != null, "chartDoc != null");

            // Filled in across the model step and the completion callback, then handed to the
            // timing loggers.
            OpenChartTimeLog logObject = new OpenChartTimeLog();
            ILoggerCollectionManager loggers = _ModelServices.GetServiceOrThrow<ILoggingService>()
                                                       .GetLoggers(new HashSet<string> { LoggingConstants.OpenChart, LoggingConstants.TabSwitchLoggingKey });

            return loggers.TimeTask(LoggingConstants.OpenDocumentAsyncImpl,
                                    () => {
                                        NewTabOptions newTabOption = NewTabOptions.CurrentTab;

                                        // Any options value that includes OpenInNewTab routes the
                                        // chart to a new tab; other flags are passed through to
                                        // the manager unchanged.
                                        if (options.HasFlag(OpenDocumentOptions.NewTab)) {
                                            newTabOption = NewTabOptions.NewTab;
                                        }
                                        // Cache state is sampled before the tab is chosen or the
                                        // load starts, so it reflects the manager's state before
                                        // this open.
                                        logObject.IsCached = _chartsMgr.IsDocumentCached(chartDocumentFilePath.ToFilePathInfo());

                                        // The tab is chosen by the base path, so a tab already
                                        // showing that chart is reused even if a working copy is
                                        // being loaded.
                                        IChartTab activeTab = GetTargetTab(chartDocumentFilePath.BasePath, newTabOption);
                                        FilePathInfo activeDocumentFilePathInfo = FilePathInfo.Empty;
                                        Model.DocumentsManager.DocumentLoadResult loadResult = Model.DocumentsManager.DocumentLoadResult.Success;

                                        var task = _coordinator.ScheduleOperation(() => {
                                                                                  logObject.BaseFilePath = chartDocumentFilePath.BasePath.GetDisplayString();
                                                                                  logObject.WorkingFilePath = chartDocumentFilePath.HasWorkingPath() ? chartDocumentFilePath.WorkingPath.GetDisplayString() : string.Empty;
                                                                                  // The previously active path is captured before the
                                                                                  // load so the completion handler can tell whether
                                                                                  // the active document really changed.
                                                                                  if(_chartsMgr.ActiveDocument != null) {
                                                                                      activeDocumentFilePathInfo = _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo;
                                                                                  }

                                                                                  // An empty-path document means the caller supplied
                                                                                  // only a file path; otherwise the in-memory document
                                                                                  // is opened as given.
                                                                                  loadResult = chartDoc.HasEmptyPath() ? _chartsMgr.OpenDocument(chartDocumentFilePath, options) : _chartsMgr.OpenDocument(chartDoc);
                                                                                      
                                                                                  
                                                                                  if (!loadResult.Succeeded) {
                                                                                      // try with only the main path
                                                                                      if (chartDocumentFilePath.HasWorkingPath()) {
                                                                                          // After this line chartDocumentFilePath no longer
                                                                                          // has a working path, and that narrowed value is
                                                                                          // also what the completion callback reports as
                                                                                          // requested.
                                                                                          chartDocumentFilePath = chartDocumentFilePath.FilePathWithBaseOnly();
                                                                                          // The tab's working chart is cleared asynchronously
                                                                                          // on the UI side, so the tab stops referring to the
                                                                                          // working copy that failed to load.
                                                                                          _coordinator.ScheduleOnUI(() => _tabService.SetWorkingChart(activeTab, FilePathInfo.Empty));
                                                                                          loadResult = _chartsMgr.OpenDocument(chartDocumentFilePath, OpenDocumentOptions.None);
                                                                                      }
                                                                                      if (!loadResult.Succeeded) {
                                                                                          // hard error
                                                                                          if (fromSyvarel) {
                                                                                              throw new SyvarelException(loadResult.Exception.Message, loadResult.Exception);
                                                                                          }
                                                                                          
                                                                                          if (!loadResult.Succeeded) {
                                                                                              // The default chart is loaded as a last resort, but
                                                                                              // loadResult keeps the original failure, so the
                                                                                              // completion callback still reports the user's
                                                                                              // document as failed.
                                                                                              var defaultDocResult = _chartsMgr.OpenDocument(ChartDocumentFilePath.SinglePath(Globals.DefaultBelreVoPriceVolumeChart), OpenDocumentOptions.None);
                                                                                              if (!defaultDocResult.Succeeded) {
                                                                                                  // If even the default chart cannot be loaded, the
                                                                                                  // operation faults and nothing further runs.
                                                                                                  throw defaultDocResult.Exception;
                                                                                              }
                                                                                          }
                                                                                      }
                                                                                  }
                                                                                  
                                                                                  // Returns the path actually active after the
                                                                                  // fallbacks, which may be the default chart's.
                                                                                  return _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo;
                                                                              }, OperationBehavior.None, "Open Chart");
                                        return _coordinator.ContinueOnUI(task, path => {
                                                                            OnLoadDocumentCompleted(new LoadDocumentCompletedArgs(activeTab,
                                                                                                                                  activeDocumentFilePathInfo,
                                                                                                                                  chartDocumentFilePath.BasePath,
                                                                                                                                  path,
                                                                                                                                  false,
                                                                                                                                  loadResult));
                                                                            return loadResult.Succeeded;
                                                                        },
                                                                        TaskContinuationOptions.OnlyOnRanToCompletion);
                                    },
                        () => {
                            // This callback reads the active document directly and assumes one
                            // exists by the time timing is logged.
                            logObject.ChartType = _chartsMgr.ActiveDocument.ChartType.ToString();
                            logObject.LoadedFilePath = _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo.GetDisplayString();
                            return logObject;
                        });
        }

        /// <summary>
        /// Opens the definition for the specified chart document replacing the content of the chart
        /// state in the only or last tab currently open.
        /// </summary>
        /// <param name="doc">The document whose path will be loaded</param>
        /// <returns></returns>
        /// <exception cref="ArgumentNullException">If <paramref name="doc"/> is <c>null</c>.</exception>
        public Task<bool> LoadDocumentAsync(ChartDocument doc) {
            // The tab is chosen and activated on the calling side before the model runs, using the
            // document's own GUI path.
            IChartTab activeTab = GetTargetTab(doc.DocumentInfo.GuiFilePathInfo);
            FilePathInfo activeDocumentFilePathInfo = FilePathInfo.Empty;
            Model.DocumentsManager.DocumentLoadResult loadResult = Model.DocumentsManager.DocumentLoadResult.Success;

            var task = _coordinator.ScheduleOperation(() => {
                                                          if(_chartsMgr.ActiveDocument != null) {
                                                              activeDocumentFilePathInfo = _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo;
                                                          }

                                                          loadResult = _chartsMgr.OpenDocument(doc);
                                                          // On failure only the default chart is tried; unlike
                                                          // OpenDocumentAsyncImpl there is no working-copy
                                                          // step and no Syvarel special case.
                                                          if (!loadResult.Succeeded) {
                                                              var result = _chartsMgr.OpenDocument(
                                                                  ChartDocumentFilePath.SinglePath(Globals.DefaultBelreVoPriceVolumeChart),
                                                                  OpenDocumentOptions.None);

                                                              if (!result.Succeeded) {
                                                                  // A default chart that also fails to load faults the
                                                                  // task, skipping the completion callback.
                                                                  throw result.Exception;
                                                              }
                                                          }

                                                          return _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo;
                                                      },
                                                      OperationBehavior.None, "Open Chart");
            var nextTask = _coordinator.ContinueOnUI(task, (path) => {
                                                               OnLoadDocumentCompleted(new LoadDocumentCompletedArgs(activeTab,
                                                                                                                     activeDocumentFilePathInfo,
                                                                                                                     doc.DocumentInfo.GuiFilePathInfo,
                                                                                                                     path,
                                                                                                                     false,
                                                                                                                     loadResult));
                                                               return loadResult.Succeeded;
                                                           }, TaskContinuationOptions.OnlyOnRanToCompletion);
            return nextTask;
        }
        #endregion

        public Task BlacklistNewNamesAsync(FilePathInfo[] names) {
            return _coordinator.ScheduleOnModel(() => _chartsMgr.BlacklistNewPath(names));
        }

        /// <summary>
        /// Gets a tab associated with the specified chart if any are open and activates it.
        /// Failing that, returns the active tab but sets its chart definition to the new chart filename and activates it.
        /// If there is no active tab, it creates a new tab and sets its chart path to the new chart filename and activates it.
        /// </summary>
        /// <param name="chart">The path of the desired chart document.</param>
        /// <param name="tabLocation">If the new chart should be in the active tab or a new tab</param>
        /// <returns>The tab to display the specified chart definition</returns>
        private IChartTab GetTargetTab(FilePathInfo chart, NewTabOptions tabLocation = NewTabOptions.CurrentTab) {
            IChartTab targetTab = null;

            // An empty path skips the search for a tab already showing that chart.
            if (!FilePathInfo.IsPathEmpty(chart)) {
                // The active tab is checked first so it wins when several tabs show the same
                // chart.
                if (_tabService.Tabs.Active.Chart == chart) {
                    targetTab = _tabService.Tabs.Active;
                }
                else {
                    targetTab = _tabService.Tabs.FirstOrDefault(t => t.Chart == chart);
                }
            }

            // A new tab is created only when no tab already shows the chart; an existing matching
            // tab is reused even when a new tab was asked for.
            if (targetTab == null && tabLocation == NewTabOptions.NewTab) {
                targetTab = _tabService.CreateTab();
            }

            // Locked tabs are never reused for a different chart; the unlocked active tab is the
            // default target.
            if (targetTab == null && !_tabService.Tabs.Active.IsLocked) {
                targetTab = _tabService.Tabs.Active;
            }

            // When the active tab is locked and the setting does not force a new tab, the last
            // unlocked tab is reused.
            if (targetTab == null && !_state.CreateNewTabWhenActiveIsLocked) {
                targetTab = _tabService.Tabs.LastOrDefault(t => !t.IsLocked);
            }

            // Reached when every tab is locked or the setting asks for a new tab, so a tab is
            // always returned.
            if (targetTab == null) {
                targetTab = _tabService.CreateTab();
            }

            // The chosen tab is pointed at the requested path even when it is empty, before any
            // load has happened; OnLoadDocumentCompleted later overwrites it with the path
            // actually loaded unless a working copy was loaded.
            _tabService.SetChart(targetTab, chart);
            _tabService.Activate(targetTab);

            return targetTab;
        }

        /// <summary>
        /// Loads into the active tab the document whose path is specified by the initial chart document.
        ///
        /// If that document fails to load, the default chart is opened instead, and if that fails as well
        /// a new chart is created.
        /// </summary>
        public Task LoadInitialChartDocumentAsync(ICS_Engine engine) {

            // The initial chart always goes into the tab that is active when this is called;
            // GetTargetTab is not consulted.
            IChartTab activeTab = _tabService.Tabs.Active;
            FilePathInfo activeDocumentFilePathInfo = FilePathInfo.Empty;
            Model.DocumentsManager.DocumentLoadResult loadResult = Model.DocumentsManager.DocumentLoadResult.Success;
            FilePathInfo originalFilePath = FilePathInfo.Empty;
            bool loadedDirty = false;
            var task = _coordinator.ScheduleOperation(() => {
                                                          var startupTimer = _UIServices.GetService<IStartupTimer>();
                                                          // The whole load, including the default fallbacks,
                                                          // is timed as one startup snapshot.
                                                          using (startupTimer.CreateSnapshotScopeGuard("Opening initial chart document")) {
                                                              if(_chartsMgr.ActiveDocument != null) {
                                                                  activeDocumentFilePathInfo = _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo;
                                                              }

                                                              ChartDocumentFilePath chartDocumentFilePath = ChartTab.TabToChartDocumentFilePath(activeTab);
                                                              ChartDocument initialChartDocument = null;
                                                              var initialDocumentPath = _state.InitialChartDocument.DocumentInfo.GuiFilePathInfo;
                                                              // The stored initial document is used only when the
                                                              // active tab has no path or already points at that
                                                              // document; a tab with a different chart keeps its
                                                              // own path.
                                                              if (chartDocumentFilePath.ToFilePathInfo().Equals(initialDocumentPath) || FilePathInfo.IsPathEmpty(chartDocumentFilePath.ToFilePathInfo())) {
                                                                  chartDocumentFilePath = ChartDocumentFilePath.SinglePath(initialDocumentPath);
                                                                  initialChartDocument = _state.InitialChartDocument;
                                                                  // A stored initial document without template text
                                                                  // cannot be opened directly, so it is loaded from
                                                                  // its path instead.
                                                                  if (String.IsNullOrEmpty(initialChartDocument.Template)) {
                                                                      initialChartDocument = null;
                                                                  }
                                                              }

                                                              // A working path means the tab holds unsaved edits;
                                                              // the completion handler then leaves the tab's path
                                                              // unchanged.
                                                              loadedDirty = chartDocumentFilePath.HasWorkingPath();
                                                              
                                                              if(initialChartDocument != null){
                                                                  loadResult = _chartsMgr.OpenDocument(initialChartDocument);
                                                              }
                                                              else {
                                                                  loadResult = _chartsMgr.OpenDocument(chartDocumentFilePath, OpenDocumentOptions.None);
                                                              }
                                                              
                                                              // Fallback order is the requested document, then the
                                                              // default chart, then a blank line chart; this
                                                              // method never faults because of a load failure.
                                                              if (!loadResult.Succeeded) {
                                                                  var defaultDocResult = _chartsMgr.OpenDocument(ChartDocumentFilePath.SinglePath(Globals.DefaultBelreVoPriceVolumeChart), OpenDocumentOptions.None);
                                                                  if (!defaultDocResult.Succeeded) {
                                                                      // If the Default chart can't be loaded, something is very wrong with ICS
                                                                      // Just create a new chart as the last possible resort
                                                                      _chartsMgr.NewDocument(String.Empty,ChartType.PRICE);
                                                                  }
                                                                 
                                                              }

                                                              var defaultChart = engine.CurrentChart;
                                                              var activeIdentifiers = _ModelServices.GetServiceOrThrow<ISymbolService>().ActiveSymbols;
                                                              // Active symbols are merged into the loaded chart
                                                              // unless it locks its identifiers, so startup keeps
                                                              // the symbols the session already had.
                                                              if (activeIdentifiers != null && activeIdentifiers.Any() && !defaultChart.GetIsIdentifierLocked()) {

                                                                  // Union removes duplicates, so symbols already on
                                                                  // the chart are not added twice.
                                                                  var ids = defaultChart.PrimaryIdentifiersState.Identifiers.Union(activeIdentifiers);
                                                                  var activeIds = defaultChart.PrimaryIdentifiersState.ActiveIdentifiers.Union(activeIdentifiers);

                                                                  defaultChart.SetPrimaryIdentifiersState(new IdentifiersState(ids, activeIds), true);
                                                              }

                                                              // Reports the path that was requested, not the
                                                              // fallback that may have been loaded.
                                                              originalFilePath = chartDocumentFilePath.BasePath;

                                                              startupTimer.Identifier = defaultChart.PrimaryTicker;
                                                              var finalFilePath = _chartsMgr.ActiveDocument.DocumentInfo.GuiFilePathInfo;
                                                              startupTimer.ChartPath = finalFilePath.ToStringWithSignature();
                                                              return finalFilePath;
                                                          }
                                                      }, OperationBehavior.None, "Open Chart");

            var uiTask = _coordinator.ContinueOnUI(task, (finalFilePath) => {
                                                             OnLoadDocumentCompleted(new LoadDocumentCompletedArgs(activeTab,
                                                                                                                   activeDocumentFilePathInfo,
                                                                                                                   originalFilePath,
                                                                                                                   finalFilePath,
                                                                                                                   loadedDirty,
                                                                                                                   loadResult));
                                                             return loadResult.Succeeded;
                                                         }, TaskContinuationOptions.OnlyOnRanToCompletion);
            return uiTask;
        }

        /// <summary>
        /// Prompts the user to save the chart or not.  If saved the same key/name is used to save the definition.
        /// </summary>
        /// <returns>true if the chart was saved, false otherwise.</returns>
        public Task<SaveOperationResult> SaveActiveDocumentAsync() {
            return SaveDocumentAsync(_chartsMgr.ActiveDocument);
        }

        /// <summary>
        /// Prompts the user to save the chart or not.  If saved the same key/name is used to save the definition.
        /// </summary>
        /// <param name="doc">The chart document to save</param>
        /// <returns>true if the chart was saved, false otherwise.</returns>
        public Task<SaveOperationResult> SaveDocumentAsync(ChartDocument doc) {
            Exception error = null;
            bool needToSaveAs = false;
            // SaveDocument returning false with no error means the document has no target yet and
            // must go through Save As.
            var modelSaveTask = _coordinator.ScheduleOperation(() => needToSaveAs = !_chartsMgr.SaveDocument(doc, out error), OperationBehavior.None, "Save Chart");

            IFileDialogResponse response = null;
            var uiSaveTask = _coordinator.ContinueOnUI(modelSaveTask, () => {
                                                                          // A save error takes precedence: the user sees the
                                                                          // error and no Save As dialog is shown.
                                                                          if (error != null) {
                                                                              _dialogServices.LaunchDocumentErrorHandlingDialog(doc.DocumentInfo.GuiFilePathInfo, error);
                                                                          }
                                                                          else if (needToSaveAs) {
                                                                              response = _dialogServices.LaunchSaveAsDialog(FileType.CHART, doc.DocumentInfo);
                                                                          }
                                                                      }, TaskContinuationOptions.OnlyOnRanToCompletion);

            // Save As handling runs on the model side after the dialog, because the manager must
            // check that no other open document has the target name.
            var finalDocTask = uiSaveTask.Then(() => _coordinator.ScheduleOperation(() => {
                                                                                        ChartDocument newDoc = null;
                                                                                        // newDoc stays null when the plain save succeeded or
                                                                                        // an earlier error occurred, which the UI step below
                                                                                        // uses to pick a branch.
                                                                                        if (error == null && needToSaveAs) {
                                                                                            // The model needs to be responsible for making sure another document isn't open with the target name of the document being saved.
                                                                                            newDoc = HandleSaveAsResponse(doc, response, out error);
                                                                                        }
                                                                                        return newDoc;
                                                                                    }, OperationBehavior.None, "Save Chart As"));

            return _coordinator.ContinueOnUI(finalDocTask, newDoc => {
                                                               if (error != null) {
                                                                   // The plain save path never sets response, so its
                                                                   // errors are shown against an empty path.
                                                                   var path = response == null ? FilePathInfo.Empty : response.FilePath;
                                                                   _dialogServices.LaunchDocumentErrorHandlingDialog(path, error);
                                                               }

                                                               // Update tabs with new reference to document
                                                               if (error == null && newDoc != null) {
                                                                   UpdateTabReferences(doc.DocumentInfo.GuiFilePathInfo, newDoc.DocumentInfo.GuiFilePathInfo);
                                                               }
                                                               else if (error == null) {
                                                                   IChartTab savedTab = _tabService.Tabs.FirstOrDefault(t => t.Chart == doc.DocumentInfo.GuiFilePathInfo);
                                                                   if (savedTab != null) {
                                                                       _tabService.RemoveAndDeleteTabWorkingChart(new[] { savedTab });
                                                                   }
                                                                   else {
                                                                       // A missing tab is logged with all open tab paths
                                                                       // rather than treated as an error for the caller.
                                                                       string openTabs = string.Join(", ", _tabService.Tabs.Select(t => t.Chart.GetDisplayString()));
                                                                       Log.Error(String.Format("Failed to find tab with chart: {0}.\n Existing tabs open are: {1}", doc.DocumentInfo.GuiFilePathInfo.GetDisplayString(), openTabs));
                                                                   }
                                                               }

                                                               // A successful plain save leaves response null and
                                                               // is reported as Saved.
                                                               if (error == null && response == null) {
                                                                   return SaveOperationResult.Saved;
                                                               }
                                                               return GetSaveResult(response, error);
                                                           }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Prompts the user to save the chart or not using the "Save As" dialog.
        /// If saved the user can specify a different key/name to save the definition.
        /// </summary>
        /// <returns> True if the chart was saved, false otherwise.</returns>
        public Task SaveActiveDocumentAsAsync() {
            return SaveAsDocumentAsync(_chartsMgr.ActiveDocument);
        }

        /// <summary>
        /// Saves all currently unsaved documents without prompting if those documents
        /// have working paths that can be stored to without prompting the user.
        ///
        /// The document's GuiPath and save state are restored after the documents were stored
        /// to their working paths.
        /// </summary>
        public void SaveWorkingCharts() {
            // Both checks must pass, so the caller must already hold model and UI access together;
            // the method runs synchronously.
            _coordinator.VerifyModelAccess();
            _coordinator.VerifyUIAccess();
            // The active document is refreshed first so its unsaved edits are included in the
            // save.
            _chartsMgr.UpdateActiveDocument();

            var tabs = _UIServices.GetServiceOrThrow<IChartTabService>().Tabs;
            var activeTab = tabs.Active;
            var docStates = new List<Tuple<ChartDocument, FilePathInfo, DocumentSaveState>>(tabs.Count);
            foreach (var tab in tabs) {
                ChartDocument chart = GetChartDocumentFromTab(tab, activeTab);
                if(chart == null) { continue;}
                // Tabs with neither a chart path nor a working path have nowhere to be saved and
                // are skipped.
                if (FilePathInfo.IsPathEmpty(tab.Chart) && FilePathInfo.IsPathEmpty(tab.WorkingChart)) { continue; }
                var info = chart.DocumentInfo;
                if (info.IsSaved) { continue; }

                var tempState = info.DocumentState;
                // The document is marked saved and pointed at the tab's working path only
                // temporarily, so the manager writes it to the working copy without a prompt.
                info.DocumentState = DocumentSaveState.Saved;

                var tempPath = chart.DocumentInfo.GuiFilePathInfo;
                info.GuiFilePathInfo = tab.WorkingChart;

                // The original path and state are kept so the second loop can restore them
                // whatever the save outcome.
                docStates.Add(new Tuple<ChartDocument, FilePathInfo, DocumentSaveState>(chart, tempPath, tempState));
            }

            IList<ChartDocument> charts = docStates.Select(origDocState => origDocState.Item1).ToList();

            Exception saveError;
            // A failed batch save is only logged; the method does not report it to the caller.
            if (!_chartsMgr.SaveDocuments(charts, out saveError)) {
                Log.Warn(saveError.Message);
            }

            // Each document gets back its real GUI path and unsaved state, so it still appears
            // dirty after being stored to its working copy.
            foreach (var origDocState in docStates) {
                var chart = origDocState.Item1;
                var tempPath = origDocState.Item2;
                var tempState = origDocState.Item3;
                if (chart != null) {
                    chart.DocumentInfo.GuiFilePathInfo = tempPath;
                    chart.DocumentInfo.DocumentState = tempState;
                }
            }
        }

        private ChartDocument GetChartDocumentFromTab(IChartTab tab, IChartTab activeTab) {
            // Get whatever chart document this tab is showing
            ChartDocument chart = null;

            // Don't try to find the document based on the tab file path or the tab working path
            // because those properties aren't reliably updated.
            if (tab == activeTab) {
                // to be sure what document we are showing is the right one.
                chart = _chartsMgr.ActiveDocument;
            }
            else {
                // Throws if more than one unsaved document has this tab's path; returns null when
                // none does, and the tab is then skipped.
                chart = _chartsMgr.UnsavedDocuments.SingleOrDefault(d => d.DocumentInfo.GuiFilePathInfo == tab.Chart);
            }
            return chart;
        }

        /// <summary>
        /// Prompts the user for whether to save the specified document or not save
        /// the specified document.
        ///
        /// If the user presses the save button it saves the chart and returns the result of the save.
        /// If the user presses the don't save button, the method returns that the document was not saved.
        /// </summary>
        /// <param name="doc">The document to ask to save</param>
        private SaveOperationResult ProcessSaveSyncOperation(ChartDocument doc) {
            var message = string.Format("{0}\n{1}", IcsApplicationStrings.SaveOnCloseMessage, doc.DocumentInfo.GuiFilePathInfo.Name);
            switch (_dialogServices.LaunchMessageBox(message, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)) {
                    case MessageBoxResult.Yes:
                        // Blocks on the save task's Result; the caller must hold coordinator
                        // synchronization so the scheduled save steps can still run.
                        return SaveDocumentAsync(doc).Result;
                    case MessageBoxResult.Cancel:
                        return SaveOperationResult.Canceled;
                    case MessageBoxResult.No:
                        return SaveOperationResult.NotSaved;
                    default:
                        // Any other dialog result is treated as a programming error and throws.
                        Log.CreateExceptionAndThrow<InvalidOperationException>("Invalid dialog response", (s) => new InvalidOperationException(s));
                        break;
            }
            return SaveOperationResult.NotSaved;
        }

        /// <summary>
        /// Saves all the unsaved documents in the view.
        /// </summary>
        /// <returns>Saved if any documents were saved, Canceled if the user canceled, otherwise NotRequired</returns>
        public SaveOperationResult SaveAllDirtyDocuments(){
            // The prompts and blocking saves run while holding coordinator synchronization.
            using (_coordinator.Synchronize()) {
                List<ChartDocument> openDocs = new List<ChartDocument>();
                // The active document is listed first so the user is asked about it before other
                // unsaved documents.
                if (!_chartsMgr.ActiveDocument.DocumentInfo.IsSaved) {
                    openDocs.Add(_chartsMgr.ActiveDocument);
                }

                openDocs.AddRange(_chartsMgr.UnsavedDocuments);
                if (openDocs.Count == 0)
                    return SaveOperationResult.NotRequired;

                var result = SaveOperationResult.NotRequired;
                foreach (var doc in openDocs) {
                    SaveOperationResult singleResult = ProcessSaveSyncOperation(doc);
                    // Cancel on any document stops the loop; documents after it are not offered
                    // and earlier saves are not undone.
                    if (singleResult == SaveOperationResult.Canceled) {
                        return singleResult;
                    }

                    // Relies on SaveOperationResult being a flags enum: Saved sticks once any
                    // document is saved, otherwise the result stays NotRequired.
                    result |= singleResult == SaveOperationResult.Saved ? SaveOperationResult.Saved : SaveOperationResult.NotRequired;
                }
                return result;
            }

        }

        private static SaveOperationResult GetSaveResult(IFileDialogResponse response, Exception saveError) {
            // A missing dialog response, a save error or an error status all count as not saved.
            if (saveError != null || response == null || response.Status == IcsServiceStatus.Failure) {
                return SaveOperationResult.NotSaved;
            }

            if (response.Status == IcsServiceStatus.Cancel) {
                return SaveOperationResult.Canceled;
            }

            if (response.Status == IcsServiceStatus.Success) {
                return SaveOperationResult.Saved;
            }

            // Any status other than OK, Canceled or Error throws.
            throw new NotSupportedException("Unsupported service result: " + response.Status);
            
        }

        /// <summary>
        /// Handles the launching the save as dialog and deals with the results depending
        /// if the user had selected an existing file or not.
        /// </summary>
        /// <param name="doc">The source document to save under the specified new name</param>
        /// <param name="response">The response to the dialog request to suggest a save as name</param>
        /// <param name="error">Outputs the exception if there was a problem saving the document</param>
        /// <returns>The new chart document from the save operation</returns>
        /// <exception cref="ArgumentNullException">If <paramref name="doc"/> is null</exception>
        /// <exception cref="ArgumentNullException">If <paramref name="response"/> is null</exception>
        private ChartDocument HandleSaveAsResponse(ChartDocument doc, IFileDialogResponse response, out Exception error) {
            if (doc == null) { Log.CreateExceptionAndThrow<ArgumentNullException>("doc", (s) => new ArgumentNullException(s)); }

            if (response == null) { Log.CreateExceptionAndThrow<ArgumentNullException>("response", (s) => new ArgumentNullException(s)); }

            error = null;

            ChartDocument result = null;
            switch (response.Status) {
                case IcsServiceStatus.Success:
                    // The new document takes the dialog's chosen path and description.
                    var info = new Model.Documents.DocumentInfo(response.FilePath) {
                                                                                       Description = response.FileDescription,
                                                                                   };
                    result = _chartsMgr.SaveAsDocument(doc, info, out error);
                    // The saved copy becomes the startup document only if the user asked for that
                    // and the save succeeded.
                    if (response.UseDocumentAsDefault && error == null) {
                        _state.InitialChartDocument = result;
                    }
                    break;
                case IcsServiceStatus.Failure:
                    // A dialog error becomes the out error, so callers show it like a save
                    // failure.
                    error = new InvalidOperationException(response.Message, response.Exception);
                    break;
                case IcsServiceStatus.Cancel:
                    // ignoring this, not an error
                    break;
                // Any other status throws instead of returning null.
                default:
                    Log.CreateExceptionAndThrow<InvalidOperationException>("An invalid response was received for saving.", (s) => new InvalidOperationException(s));
                    break;
            }

            return result;
        }

        /// <summary>
        /// Launches the save as dialog and saves the source document with a new name if the user chose to save it.
        /// </summary>
        /// <param name="srcDoc">the source document to save with the specified new name.</param>
        public Task<SaveOperationResult> SaveAsDocumentAsync(ChartDocument srcDoc) {
            IFileDialogResponse response = null;
            var uiSaveAsTask = _coordinator.ScheduleOnUI(() => {
                                                             response = _dialogServices.LaunchSaveAsDialog(FileType.CHART, srcDoc.DocumentInfo);
                                                         });

            Exception error = null;

            var modelSaveTask = uiSaveAsTask.Then(() => _coordinator.ScheduleOperation(() => {
                                                           // The model needs to be responsible for making sure another document isn't open with the target name of the document being saved.  
                                                           return HandleSaveAsResponse(srcDoc, response, out error);
                                                       }, OperationBehavior.None, "Save Chart As"));

            // The UI step runs only if the model step completed; on a Canceled status no tab is
            // changed.
            return _coordinator.ContinueOnUI(modelSaveTask, newDoc => {
                                                                if (error != null) {
                                                                    _dialogServices.LaunchDocumentErrorHandlingDialog(response.FilePath, error);
                                                                }
                                                                else if (response != null && response.Status == IcsServiceStatus.Success) {
                                                                    // Update tabs with new reference to document
                                                                    UpdateTabReferences(srcDoc.DocumentInfo.GuiFilePathInfo, newDoc.DocumentInfo.GuiFilePathInfo);
                                                                }

                                                                return GetSaveResult(response, error);
                                                            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }


        /// <summary>
        /// Iterates over all of the tabs to see if their chart needs to be switched to a different value.
        /// </summary>
        /// <param name="originalPath">The old path that might be being used by any of the tabs</param>
        /// <param name="newPath">The new path that should be displayed by any tabs currently using the old path</param>
        private void UpdateTabReferences(FilePathInfo originalPath, FilePathInfo newPath) {
            // Identical paths need no tab change, which also keeps working copies from being
            // deleted.
            if (originalPath == newPath) return;

            IChartTabCollection tabs = _tabService.Tabs;
            foreach (IChartTab t in tabs) {
                if (t.Chart == originalPath) {
                    _tabService.SetChart(t, newPath);
                    // A retargeted tab loses its working copy because that copy belonged to the
                    // old path.
                    _tabService.RemoveAndDeleteTabWorkingChart(new[] { t });
                }
            }
        }

        /// <summary>
        /// Deletes all of the specified chart documents, cleaning up all resources associated with the document.
        /// </summary>
        /// <param name="docs">A collection of the documents to be deleted</param>
        /// <exception cref="ArgumentNullException">If <paramref name="docs"/> is null</exception>
        public Task DeleteChartDocuments(IEnumerable<ChartDocument> docs) {
            Contract.Requires(docs != null, "docs != null");

            return _coordinator.ScheduleOnModel(() => {
                                                    // A failed delete is logged and the remaining
                                                    // documents are still processed; the task does not
                                                    // fault.
                                                    foreach (var doc in docs) {
                                                        var request = new DeleteDocumentRequest { GuiPathInfo = doc.DocumentInfo.GuiFilePathInfo };
                                                        var response = _ModelServices.GetServiceOrThrow<IServiceProtocolFactory>().CreateProtocol<DeleteDocumentResponse>().Execute(request);
                                                        if (response.Status != IcsServiceStatus.Success) {
                                                            Log.Error(String.Format("Failed to delete file: {0}", request.GuiPathInfo.Name));
                                                        }
                                                    }
                                                });
        }

        /// <summary>
        /// Returns the document whose path is specified by <paramref name="path"/> or null if the
        /// specified path or document are unknown to the chart document manager.
        /// </summary>
        /// <param name="path">The path of the chart to retrieve.</param>
        /// <param name="reload">An indication if the specified document should be reloaded instead of using the cached copy.</param>
        public Task<ChartDocument> GetChartDocumentAsync(ChartDocumentFilePath path, bool reload) {
            // Make sure to return a clone of the document so the caller can't make changes to it behind the scenes.
            var task = _coordinator.ScheduleOnModel(() => {
                                                        Exception ignored;
                                                        // Load errors are returned alongside the document
                                                        // and shown by the UI step instead of faulting the
                                                        // task.
                                                        ChartDocument doc = _chartsMgr.GetDocument(path, reload, out ignored);
                                                        if (doc != null) {
                                                            doc = ChartDocument.CopyDocument(doc, doc.DocumentInfo);
                                                        }

                                                        // doc has just been replaced by a copy, so this
                                                        // reference comparison only holds when no document
                                                        // was found and the active document is also null,
                                                        // which the first test excludes.
                                                        if (_chartsMgr.ActiveDocument != null && doc == _chartsMgr.ActiveDocument) {
                                                            _chartsMgr.UpdateActiveDocument();
                                                        }

                                                        return Tuple.Create(doc, ignored);
                                                    });

            return _coordinator.ContinueOnUI(task, (result) => {
                                                       if (result.Item2 != null) {
                                                           // The error is shown against the base path, even
                                                           // when a working path was requested.
                                                           _dialogServices.LaunchDocumentErrorHandlingDialog(path.BasePath, result.Item2);
                                                       }
                                                       return result.Item1;
                                                   }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }


        /// <summary>
        /// Returns the document information for the document whose path is specified by <paramref name="filePath"/>
        /// or <see cref="Model.Documents.DocumentInfo.Empty"/> if the specified path or document are unknown to the chart document manager.
        /// This method does not block the main thread while waiting for the request.
        /// </summary>
        /// <param name="filePath">The path of the chart to retrieve.</param>
        /// <param name="reload">An indication if the specified document should be reloaded instead of using the cached copy.</param>
        /// <exception cref="ArgumentNullException">If <paramref name="filePath"/> is <c>null</c></exception>
        public Task<Model.Documents.DocumentInfo> GetDocumentInfoAsync(ChartDocumentFilePath filePath, bool reload = false) {
            Contract.Requires(filePath != null, "filePath != null");
            Task<Model.Documents.DocumentInfo> task = _coordinator.ScheduleOnModel(() => {
                                                                                       Exception ignored;
                                                                                       ChartDocument doc = _chartsMgr.GetDocument(filePath, reload, out ignored);
                                                                                       // Unknown paths or failed loads yield
                                                                                       // DocumentInfo.Empty, never null, and the load error
                                                                                       // is dropped.
                                                                                       Model.Documents.DocumentInfo result = Model.Documents.DocumentInfo.Empty;
                                                                                       if (doc != null) {
                                                                                           result = doc.DocumentInfo;
                                                                                       }
                                                                                       return result;
                                                                                   });

            return task;
        }

        /// <summary>
        /// Returns the chart document info for the currently active chart.
        /// This method blocks the main thread while waiting for the request.
        /// </summary>
        public Model.Documents.DocumentInfo GetActiveChartDocumentInfo() {
            // Both checks must pass, so the caller must already hold model and UI access.
            _coordinator.VerifyModelAccess();
            _coordinator.VerifyUIAccess();
            return _chartsMgr.ActiveDocument.DocumentInfo;
        }


        /// <summary>
        /// Returns the chart document info for the currently active chart.
        /// This method does not block the main thread while waiting for the request.
        /// </summary>
        public Task<Model.Documents.DocumentInfo> GetActiveChartDocumentInfoAsync() {
            return _coordinator.ScheduleOnModel(() => _chartsMgr.ActiveDocument.DocumentInfo);
        }

        /// <summary>
        /// Returns the chart document for the currently active chart.
        /// This method does not block the main thread while waiting for the request.
        /// </summary>
        public Task<ChartDocument> GetActiveChartDocumentAsync() {
            // Make sure to return a clone of the document so the caller can't make changes to it behind the scenes.
            return _coordinator.ScheduleOnModel(() => {
                                                    // Active edits are pushed into the document before
                                                    // copying, so the copy reflects the current chart.
                                                    _chartsMgr.UpdateActiveDocument();
                                                    var doc = _chartsMgr.ActiveDocument;
                                                    return doc == null ? null : ChartDocument.CopyDocument(doc, doc.DocumentInfo);
                                                });
        }

        /// <summary>
        /// Generates a unique filepath to be used as a working file path based on the guid from the OS.
        ///
        /// Example output: Personal:/{475A40BD-8A92-4BD0-8522-C269D7A7D3DB}.ICS_WSREFC
        /// </summary>
        public FilePathInfo GenerateWorkingFilePath() {
            return new FilePathInfo {
                                        Volume = "Personal:",
                                        Directory = "/",
                                        Name = GenerateFileName(),
                                        Signature = ".ICS_WSREFC"
                                    };
        }

        /// <summary>
        /// Generates a file name using the OS to generate a unique guid.
        /// </summary>
        private string GenerateFileName() {
            // The "B" format wraps the GUID in braces; the invariant culture keeps the name
            // independent of user locale.
            return Guid.NewGuid().ToString("B", CultureInfo.InvariantCulture);
        }

        public void Dispose() {
            // Repeated calls are no-ops, so the callback is unregistered only once.
            if (_isDisposed) return;

            _disposables.Dispose();

            _isDisposed = true;
        }

        #region Utility
        /// <summary>
        /// An utility method to deal with the result in Open Chart scenario.
        /// </summary>
        /// <param name="filePath">The given file path.</param>
        /// <param name="result">The result to the open chart document.</param>
        private void NotifyResult(FilePathInfo filePath, Model.DocumentsManager.DocumentLoadResult result) {
            Contract.Requires(result != null, "result != null");

            if (!result.Succeeded) {
                Log.Error(String.Format("Failed to load '{0}', reverting to the default chart.", filePath), result.Exception);
                _dialogServices.LaunchDocumentErrorHandlingDialog(filePath, result.Exception);
            }
            // A warning is reported even when the load succeeded, and both logged and sent to the
            // UI as a message.
            if (result.Warning != null) {
                Log.Warn(String.Format("Warning occurred loading '{0}', Warning: {1} Details: {2}", filePath, result.Warning, result.WarningDetails));
                _UIServices.GetServiceOrThrow<IMessenger>().Send(new TemplateWarningMessage(result.Warning, result.WarningDetails));
            }
        }
        #endregion
        #region Event Handlers

        private void InitializeChartsManager(ChartDocumentsManager chartsMgr){
            chartsMgr.PropertyChangedWithData += (sender, args) => {
                // Only notifications carrying a path update the window title; other property
                // changes are ignored.
                if (args.Data is FilePathInfo) {
                    var path = (FilePathInfo)args.Data;
                    // The event is raised on the model side, so the title change is marshalled to
                    // the UI.
                    _coordinator.ScheduleOnUI(() => {
                                                  var w = _UIServices.GetServiceOrThrow<IApplicationWindow>();
                                                  w.Title = String.Format("Interactive Charting[{0}]", path.GetDisplayString());
                                              });
                }
            };
        }
        /// <summary>
        /// Responds to the handler being actively called by the operation manager because it
        /// needs to suppress processing while the ResetsChart operation runs.
        ///
        /// Currently this occurs only during formstartup and when an operation is accepted that
        /// is supposed to replace the definition of the current chart.
        /// </summary>
        private void OnResetsChartOperationStart() {
            // The flag is cleared only by OnLoadDocumentCompleted, and only when the loaded path
            // matches the path active before the load.
            _bindableProperties.IsChartLoading = true;
        }

        /// <summary>
        /// Responds to the existing document having been replaced with the new document from the specified filepath.
        /// This method's argument allows us to check for only documents that were loaded by UI actions and
        /// allows us to log/notify the user of any problems
        /// </summary>
        /// <param name="args">The arguments for the event</param>
        /// <exception cref="ArgumentNullException">If <paramref name="args"/> is null.</exception>
        private void OnLoadDocumentCompleted(LoadDocumentCompletedArgs args) {
            Contract.Requires(args != null, "args != null");
            var activeFilePath = args.LoadedFilePathInfo;

            var result = args.Result;
            // A document loaded from a working copy leaves the tab's path untouched, so the tab
            // still refers to its working copy.
            if (!args.IsLoadedDirty) {
                _tabService.SetChart(args.ActiveTab, activeFilePath);
            }
            FilePathInfo requestedFilePath = args.RequestedDocumentFilePath;

            // Errors are reported against the requested path, not the fallback that was loaded.
            NotifyResult(requestedFilePath, result);

            // The loading flag is cleared only when the loaded path equals the path active before
            // the load.
            if (activeFilePath == args.ActiveDocumentFilePath) {
                _bindableProperties.IsChartLoading = false;
            }
        }
        #endregion

        #region Private Fields

        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(ChartsServices));

        private readonly ChartDocumentsManager _chartsMgr;

        private readonly ICoordinator _coordinator;
        private readonly IDialogServices _dialogServices;
        private readonly ControllerStateWrapper _state;
        private readonly IServiceProvider _UIServices;
        private readonly IServiceProvider _ModelServices;
        private readonly IChartTabService _tabService;

        private readonly BindableInstancePropertiesService _bindableProperties;

        private readonly CompositeDisposable _disposables;

        private bool _isDisposed;
        #endregion


        /// <summary>
        /// Defines the arguments of the <see cref="OnLoadDocumentCompleted"/> method.
        /// </summary>
        private class LoadDocumentCompletedArgs {
            #region Public Properties
            /// <summary>
            /// The tab that was being used for loading the chart
            /// </summary>
            public IChartTab ActiveTab { get { return _activeTab; } }

            /// <summary>
            /// The given file path of the chart definition file.
            /// </summary>
            public FilePathInfo RequestedDocumentFilePath { get { return _requestedFilePath; } }

            /// <summary>
            /// The path of the document that was active before the load began
            /// </summary>
            public FilePathInfo ActiveDocumentFilePath { get { return _activeFilePath; } }

            /// <summary>
            /// The file path of the chart definition associated with the document that was just loaded.
            /// </summary>
            public FilePathInfo LoadedFilePathInfo { get { return _loadedFilePath; } }

            /// <summary>
            /// Whether the new document was loaded from a working copy
            /// </summary>
            public bool IsLoadedDirty { get { return _loadedDirty; } }

            /// <summary>
            /// The result of the load.
            /// </summary>
            public Model.DocumentsManager.DocumentLoadResult Result { get { return _result; } }
            #endregion

            #region Construction
            /// <summary>
            /// Initializes a new instance of the <see cref="LoadDocumentCompletedArgs"/> class.
            /// </summary>
            /// <param name="activeTab">The tab that was being used for loading the chart</param>
            /// <param name="activeFilePathInfo">The active chart's guipath before the new chart was loaded</param>
            /// <param name="requestedFilePathInfo">The given file path of the chart definition file.</param>
            /// <param name="loadedFilePathInfo">The file path of the chart definition associated with the document that was just loaded.</param>
            /// <param name="loadedDirty">Whether the new document was loaded from a working copy</param>
            /// <param name="result">The result of the load.</param>
            /// <exception cref="ArgumentNullException">If <paramref name="activeTab"/> is <c>null</c>.</exception>
            /// <exception cref="ArgumentNullException">If <paramref name="result"/> is <c>null</c>.</exception>
            public LoadDocumentCompletedArgs(IChartTab activeTab, FilePathInfo activeFilePathInfo, FilePathInfo requestedFilePathInfo, FilePathInfo loadedFilePathInfo, bool loadedDirty, Model.DocumentsManager.DocumentLoadResult result) {
                Contract.Requires(activeTab != null, "activeTab != null");
                Contract.Requires(result != null, "result != null");
                _activeFilePath = activeFilePathInfo;
                _activeTab = activeTab;
                _requestedFilePath = requestedFilePathInfo;
                _loadedFilePath = loadedFilePathInfo;
                _result = result;
                _loadedDirty = loadedDirty;
            }
            #endregion

            #region Private Fields
            private readonly IChartTab _activeTab;
            private readonly FilePathInfo _requestedFilePath;
            private readonly FilePathInfo _activeFilePath;
            private readonly FilePathInfo _loadedFilePath;
            private readonly bool _loadedDirty;
            private readonly Model.DocumentsManager.DocumentLoadResult _result;
            #endregion
        }

        private class OpenChartTimeLog {
            public string BaseFilePath { get; set; }
            public string WorkingFilePath { get; set; }
            public bool IsCached { get; set; }
            public string ChartType { get; set; }
            public string LoadedFilePath { get; set; }
        }
    }
}

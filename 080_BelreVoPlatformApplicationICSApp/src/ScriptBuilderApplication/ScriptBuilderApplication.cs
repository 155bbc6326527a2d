using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using GalaSoft.MvvmLight.Messaging;
using BelreVo.Platform.Application.ICS.Application.BatchJobApplication;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.Exporting;
using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.ApplicationInterface.Scripting;

namespace BelreVo.Platform.Application.ICS.Application.ScriptBuilderApplication
{
    /// <summary>
    /// Drives the active chart from external scripts: records whether this session was started for
    /// a script, exports the chart to PDF through a batch job, and reports the job result through a
    /// script callback.
    /// </summary>
    internal class ScriptBuilderApplication : IScriptBuilderApplication
    {
        /// <summary>
        /// Set once from saved application state; None means the session was not started for a
        /// script, so no script action is accepted.
        /// </summary>
        private enum ScriptTarget
        {
            None,
            ChartDocument,
            NotSupportedDocument,
        }

        /// <summary>
        /// Holds only the callback of the most recent export; starting a second export before the
        /// first finishes replaces it, so both jobs report to the newer callback.
        /// </summary>
        private ScriptResultCallback _currentCallback;
        private ScriptTarget Target { get; set; }
        private IServiceProvider Services { get; set; }
        private FilePathInfo ScriptDocumentFilePath { get; set; }

        public ScriptBuilderApplication(IServiceProvider services)
        {
            Contract.Requires(services != null);
            Services = services;
            Target = ScriptTarget.None;
            ScriptDocumentFilePath = FilePathInfo.Empty;
        }

        /// <summary>
        /// Only a session loaded with a chart document can export; in any other state the callback
        /// gets an error at once and a finished task is returned, so callers can always await the
        /// result.
        /// </summary>
        public Task DownloadToPdfAsScriptBuilderActionAsync(ScriptResultCallback callback, string ticker, string outputfile)
        {
            Contract.Requires(callback != null);
            Contract.Requires(ticker != null);
            Contract.Requires(!String.IsNullOrEmpty(outputfile));
            Contract.Ensures(Contract.Result<Task>() != null);

            switch (Target)
            {
                case ScriptTarget.None:
                case ScriptTarget.NotSupportedDocument:
                    callback.Invoke(ScriptResult.Error("Encountered unsupported script action target."));
                    return Tasks.NoOp;
                case ScriptTarget.ChartDocument:
                    return DownloadChartToPdfAsync(callback, ticker, outputfile);
                default:
                    throw new NotSupportedException();
            }
        }
        /// <summary>
        /// The returned task completes when the batch job task does; the outcome reaches the script
        /// only through the callback, driven by the job status messages.
        /// </summary>
        private Task DownloadChartToPdfAsync(
            ScriptResultCallback callback, string ticker, string outputfile)
        {
            // Execute a chart-based batch job.
            IChartsServices chartServices = Services.GetServiceOrThrow<IChartsServices>();
            // Pull out the coordinator for the closure of the Task continuation.
            ICoordinator coordinator = Services.GetServiceOrThrow<ICoordinator>();
            // The continuation runs only if fetching the active chart succeeded; if that fails or
            // is cancelled, nothing is exported and the callback is never invoked.
            return coordinator.ContinueOnUI<ChartDocument, Task>(
                chartServices.GetActiveChartDocumentAsync(),
                activeChartDocument =>
                {
                    // Usage log for ScriptBuilder.
                    LogUsageUtilities.TryLogAsJsonValue(
                        LoggingConstants.UsageLogging, "ScriptBuilder",
                        () => new
                        {
                            chartGuiPath = activeChartDocument.DocumentInfo.GuiFilePathInfo.ToString(),
                            ticker = ticker,
                            outputFile = outputfile
                        });

                    // The batch preferences supply every option except the security list, which
                    // becomes just the given ticker.
                    var options = CreateBatchOptions(ticker);
                    var pageInfo = PageSetupInfo.NorthAmericaLetter;

                    var info = new ExportJobInfo(options, pageInfo)
                    {
                        ChartGuiFilePaths = new List<FilePathInfo>
                        {
                            activeChartDocument.DocumentInfo.GuiFilePathInfo
                        },
                        ExportOptions = new ExportOptions
                        {
                            OutputFilePath = outputfile,
                            OutputFormat = ExportFormatType.PDF
                        }
                    };

                    // Each export gets its own batching service container, which is disposed once
                    // the job task ends.
                    var referenceManager =  Services.GetServiceOrThrow<BatchingServicesReferenceManager>();
                    AsyncBatchJobInfo asyncJobInfo = 
                        referenceManager.CreateNewBatchingServices().ExportJobAsync(info, activeChartDocument);

                    // Register for Job Status messages.
                    Services.GetServiceOrThrow<IApplicationService>().MonitorBatchJobAsync(asyncJobInfo.JobId);
                    // The callback is stored before registering for messages, so a status message
                    // that arrives at once already finds the callback to invoke.
                    _currentCallback = callback;
                    // Registration is keyed by the job id, so messages for other batch jobs do not
                    // reach this handler.
                    Services.GetServiceOrThrow<IMessenger>().Register<BatchJobMessage>(this, asyncJobInfo.JobId, ProcessBatchJobMessage);
                    // When done with the batch job services, clean up. Dispose the service container used for the 
                    // batch job, and release the reference to it in the BatchingServicesReferenceManager.
                    coordinator.ContinueOnUI(asyncJobInfo.JobTask, referenceManager.DisposeBatchingServices, TaskContinuationOptions.None);

                    return asyncJobInfo.JobTask;
                }, TaskContinuationOptions.OnlyOnRanToCompletion
                ).Unwrap();
        }

        /// <summary>
        /// Either the ScriptDocument key or the EditingInScript key marks the session as script
        /// related. Only a parseable absolute path with the chart signature turns on chart export;
        /// anything else leaves the unsupported target.
        /// </summary>
        public void LoadScriptBuilderState(IApplicationStateEnumerable applicationState)
        {
            Contract.Requires(applicationState != null);

            string scriptDocumentPath;
            bool hasScriptDocument =
                applicationState.Read("ScriptDocument", out scriptDocumentPath);
            bool isCurrentlyEditing = applicationState.ContainsKey("EditingInScript");

            //There's no script document state.
            if (!hasScriptDocument && !isCurrentlyEditing)
            {
                //This is not a script session.
                Target = ScriptTarget.None;
            }
            else
            {
                //This is a script-related session.
                Target = ScriptTarget.NotSupportedDocument;

                FilePathInfo documentPath;
                // If only EditingInScript is present, scriptDocumentPath is whatever Read put in
                // its out parameter, and a failed parse keeps the unsupported target.
                if (GuiPath.TryParseFilePathInfo(scriptDocumentPath, GuiPathStyle.WithSignature, out documentPath))
                {
                    ScriptDocumentFilePath = documentPath;
                    if (ScriptDocumentFilePath.Signature == ".ICS_CHART")
                    {
                        Target = ScriptTarget.ChartDocument;
                        InjectAsInitialChartDocument(documentPath);
                    }
                }
            }
        }

        /// <summary>
        /// Makes the script's chart the one the active tab opens and the current template. The
        /// stored initial chart is blanked when it points at a different file, so it cannot replace
        /// the script's chart.
        /// </summary>
        private void InjectAsInitialChartDocument(FilePathInfo info)
        {
            State state = Services.GetServiceOrThrow<State>();
            if (new ControllerStateWrapper(state, Services.GetServiceOrThrow<IStaticResourceManager>()).InitialChartDocument.DocumentInfo.GuiFilePathInfo != info)
            {
                state.SetString("ICS$INITIAL_CHART_DOCUMENT", "", SettingsLevel_t.APP_LEVEL);
            }
            state.SetString("ICS_WS_CURRENT_TEMPLATE", info.ToString(), SettingsLevel_t.APP_LEVEL);
            var service = Services.GetServiceOrThrow<IChartTabService>();
            service.SetChart(service.Tabs.Active, info);
        }

        /// <summary>
        /// Writes ScriptError and ScriptDocument back for the script to read. A session that was
        /// not script related writes nothing.
        /// </summary>
        public void SaveScriptBuilderState(IApplicationStateEnumerable applicationState)
        {
            Contract.Requires(applicationState != null);

            switch (Target)
            {
                case ScriptTarget.None:
                    break;
                case ScriptTarget.ChartDocument:
                case ScriptTarget.NotSupportedDocument:
                    //Clear any old error states.
                    SetScriptError(applicationState, String.Empty);

                    var docService = Services.GetServiceOrThrow<IChartsServices>();
                    var info = docService.GetActiveChartDocumentInfo();

                    //Need to ensure we remember the file path of the current document,
                    //and save it if necessary.  This can throw if the user cancels the save request.
                    if (!info.IsSaved)
                    {
                        // The save is waited on, so the info read right after reflects its
                        // outcome, and a failed save surfaces here.
                        docService.SaveActiveDocumentAsync().GetAwaiter().GetResult();
                        info = docService.GetActiveChartDocumentInfo();
                    }
                    FilePathInfo documentInfo = info.GuiFilePathInfo;

                    //Treat documents with a state of new as having never been saved.
                    //(This should never actually happen because of the auto-save behavior,
                    //but better safe.)
                    if (info.DocumentState == DocumentSaveState.New)
                    {
                        // A new document is written as an empty path, so a script never gets a
                        // path to a file that was never written.
                        documentInfo = FilePathInfo.Empty;
                    }

                    //Handle saving documents that are not able to be saved normally
                    //in this session.
                    //Any new document or document in an unknown location can not be used
                    //with the ScriptBuilder API, since it may not be available on another
                    //desktop.  They must be saved to a logical location (profile of group).
                    //This message will call out to users of the script that the document
                    //was not saved.
                    if (!info.IsSaved)
                    {
                        SetScriptError(applicationState, "Chart document is not saved.");
                    }

                    // Even when the error is set, the path is still written, which may be empty.
                    SetScriptDocument(applicationState, documentInfo.ToStringWithSignature());
                    break;
                default:
                    throw new NotSupportedException();
            }
        }

        private void SetScriptError(IApplicationStateEnumerable state, string msg)
        {
            Contract.Requires(msg != null);
            state.Write("ScriptError", msg);
        }

        private void SetScriptDocument(IApplicationStateEnumerable state, string guiFilePath)
        {
            Contract.Requires(guiFilePath != null);
            state.Write("ScriptDocument", guiFilePath);
        }

        private BatchOptions CreateBatchOptions(string ticker)
        {
            Contract.Requires(ticker != null);

            // Use *active* preferences for most batching parameters
            var services = Services;
            State state = services.GetServiceOrThrow<State>();
            IStaticResourceManager staticResourceManager = services.GetServiceOrThrow<IStaticResourceManager>();
            var prefs = new ControllerStateWrapper(state, staticResourceManager).BatchPreferences;

            // Use the "symbol" as the security token for this batch.
            var options = prefs.BatchOptions.With(
                tickers: SingletonEnumerable.Create<String>(ticker));

            return options;
        }

        /// <summary>
        /// Initialized and Executing are progress only. Cancelled and Failed both report the job's
        /// error message, and every final status unregisters first, so the callback runs once per
        /// job.
        /// </summary>
        private void ProcessBatchJobMessage(BatchJobMessage msg)
        {
            ScriptResultCallback localCallback = _currentCallback;
            switch (msg.JobStatus)
            {
                case BatchJobMessage.JobStatusType.Initialized:
                case BatchJobMessage.JobStatusType.Executing:
                    // Do nothing
                    break;
                case BatchJobMessage.JobStatusType.Cancelled:     //fall through to Failed case
                case BatchJobMessage.JobStatusType.Failed:
                    UnregisterFromMessenger();
                    localCallback(ScriptResult.Error(msg.ErrorMessage));
                    break;
                case BatchJobMessage.JobStatusType.Completed:
                    UnregisterFromMessenger();
                    localCallback(ScriptResult.Ok);
                    break;
                default:
                    throw new NotSupportedException();
            }
        }

        private void UnregisterFromMessenger()
        {
            // This removes every registration held by this instance, not just the one for the
            // finished job.
            Services.GetServiceOrThrow<IMessenger>().Unregister(this);
        }
    }
}

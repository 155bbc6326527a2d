/*
 * Runs chartlist document commands by splitting each into steps queued through ICoordinator. File
 * dialogs run on the UI side, document-manager work runs on the model side, and error dialogs come
 * back on the UI side. Steps hand data forward through captured locals such as response, error and
 * doc rather than through task results. Continuations use OnlyOnRanToCompletion, so a step that
 * faults or is cancelled skips the steps after it. The stored InitialChartlistPath ties the open,
 * set-default and startup-load commands together. The batching methods write preferences into a
 * document and then reuse SaveDocumentAsync.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.BatchingDialog;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Batching;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    public class ChartlistsServices : IChartlistsServices
    {
        #region Private Fields

        private readonly ChartlistDocumentsManager _chartlistsMgr;
        private readonly ICoordinator _coordinator;
        private readonly IDialogServices _dialogServices;
        private readonly ControllerStateWrapper _state;
        private readonly IServiceProvider _services;

        #endregion

        #region Constructors

        public ChartlistsServices(IServiceProvider services, ControllerStateWrapper state, ChartlistDocumentsManager chartlistsMgr)
        {
            if (services == null) { throw new ArgumentNullException(nameof(services)); }
            if (state == null) { throw new ArgumentNullException(nameof(state)); }
            if (chartlistsMgr == null) { throw new ArgumentNullException(nameof(chartlistsMgr)); }

            // Both services must be available from the provider. A missing one throws
            // ArgumentNullException naming the field rather than a parameter.
            _coordinator = services.GetService<ICoordinator>();
            _dialogServices = services.GetService<IDialogServices>();

            if (_coordinator == null) { throw new ArgumentNullException(nameof(_coordinator)); }
            if (_dialogServices == null) { throw new ArgumentNullException(nameof(_dialogServices)); }

            _chartlistsMgr = chartlistsMgr;
            _state = state;
            _services = services;
        }

        #endregion

        #region IChartlistsServices Methods

        /// <summary>
        /// Opens the stored initial chartlist, falling back to all charts. For example, if the path
        /// is set but opening fails, error is kept, OpenAllChartsAsActive runs, and the UI step
        /// then shows the failed path with its error.
        /// </summary>
        public Task LoadInitialChartlistDocumentAsync()
        {
            Exception error = null;
            FilePathInfo initDoc = FilePathInfo.Empty;

            var task = _coordinator.ScheduleOnModel(() =>
            {
                // The timer snapshot spans the whole open, including the fallback.
                using (_services.GetService<IStartupTimer>().CreateSnapshotScopeGuard("Opening initial chart list document"))
                {
                    initDoc = _state.InitialChartlistPath;
                    if (!FilePathInfo.IsPathEmpty(initDoc))
                    {
                        _chartlistsMgr.OpenDocument(initDoc, setAsActive: true, error: out error);
                        // This early return is the only way to skip the fallback, and it is taken
                        // only when the open reported no error.
                        if (error == null) { return; }
                    }

                    _chartlistsMgr.OpenAllChartsAsActive();
                }
            });

            // The UI step reads error and initDoc written by the model lambda. It can rely on them
            // only because it is chained after that task.
            return _coordinator.ContinueOnUI(task, () =>
            {
                if (error != null)
                {
                    _dialogServices.LaunchDocumentErrorHandlingDialog(initDoc, error);
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public Task SetAllChartsInitialChartlistAsync()
        {
            return _coordinator.ScheduleOnModel(() =>
            {
                // With the path emptied, the next LoadInitialChartlistDocumentAsync goes straight
                // to OpenAllChartsAsActive.
                _state.InitialChartlistPath = FilePathInfo.Empty;
            });
        }

        public Task OpenAllChartsListAsync()
        {
            return _coordinator.ScheduleOnModel(() =>
            {
                _chartlistsMgr.OpenAllChartsAsActive();
            });
        }

        public Task RefreshAllChartsAsync()
        {
            return _coordinator.ScheduleOnModel(() =>
            {
                _chartlistsMgr.RefreshAllChartDocuments();
            });
        }

        public Task OpenDocumentAsync()
        {
            IFileDialogResponse response = null;
            Exception error = null;

            var taskUI = _coordinator.ScheduleOnUI(() =>
            {
                response = _dialogServices.LaunchOpenDialog(FileType.CHARTLIST);
            });

            var taskModel = _coordinator.ContinueOnModel(taskUI, () =>
            {
                // Any status other than Success does nothing, so error stays null and no error
                // dialog appears.
                if (response.Status == IcsServiceStatus.Success)
                {
                    _chartlistsMgr.OpenDocument(response.FilePath, setAsActive: true, error: out error);
                    // The dialog's toggle decides whether this path becomes the one
                    // LoadInitialChartlistDocumentAsync opens later.
                    if (response.UseDocumentAsDefault)
                    {
                        _state.InitialChartlistPath = response.FilePath;
                    }

                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
    "OpenChartlist",
() => new { request = response.FilePath.ToString(), toggleState = response.UseDocumentAsDefault });
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);

            return _coordinator.ContinueOnUI(taskModel, () =>
            {
                if (error != null)
                {
                    _dialogServices.LaunchDocumentErrorHandlingDialog(response.FilePath, error);
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// The task result is whatever the manager returned. It is delivered only after any error
        /// dialog has been launched.
        /// </summary>
        public Task<ChartlistDocument> OpenDocumentAsync(FilePathInfo path, bool setAsActive)
        {
            Exception error = null;
            ChartlistDocument doc = null;

            var task = _coordinator.ScheduleOnModel(() =>
            {
                doc = _chartlistsMgr.OpenDocument(path, setAsActive, out error);
            });

            return _coordinator.ContinueOnUI(task, () =>
            {
                if (error != null)
                {
                    _dialogServices.LaunchDocumentErrorHandlingDialog(path, error);
                }

                return doc;
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public Task<ChartlistDocument> GetActiveDocumentAsync()
        {
            return _coordinator.ScheduleOnModel(() =>
            {
                var doc = _chartlistsMgr.ActiveDocument;
                // The caller gets the result of ChartlistDocument.CopyDocument rather than the
                // manager's ActiveDocument object, or null when there is no active document.
                return (doc == null) ? null : ChartlistDocument.CopyDocument(doc);
            });
        }

        public Task<ChartlistDocument> CreateNewDocumentAsync()
        {
            IFileDialogResponse response = null;
            Exception error = null;
            ChartlistDocument doc = null;

            var taskUI = _coordinator.ScheduleOnUI(() =>
            {
                // The save-as dialog starts from DocumentInfo.Empty because no existing document
                // is involved.
                response = _dialogServices.LaunchSaveAsDialog(FileType.CHARTLIST, DocumentInfo.Empty);
            });

            var taskModel = _coordinator.ContinueOnModel(taskUI, () =>
            {
                if (response.Status == IcsServiceStatus.Success)
                {
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "CreateChartlist",
                        () => new { request = response.FilePath.ToString() });

                    doc = _chartlistsMgr.CreateNewDocument(response.FilePath, out error);
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);

            return _coordinator.ContinueOnUI(taskModel, () =>
            {
                if (error != null)
                {
                    _dialogServices.LaunchDocumentErrorHandlingDialog(response.FilePath, error);
                }

                // doc stays null when the dialog did not return Success.
                return doc;
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public Task RenameDocumentAsync(FilePathInfo path)
        {
            IFileDialogResponse response = null;
            Exception error = null;

            var taskUI = _coordinator.ScheduleOnUI(() =>
            {
                response = _dialogServices.LaunchRenameDialog(FileType.CHARTLIST, new DocumentInfo(path));
            });

            var taskModel = _coordinator.ContinueOnModel(taskUI, () =>
            {
                if (response.Status == IcsServiceStatus.Success)
                {
                    // The document is renamed from the original path to the one chosen in the
                    // dialog. The error dialog below reports the original path.
                    _chartlistsMgr.RenameDocument(path, response.FilePath, out error);
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);

            return _coordinator.ContinueOnUI(taskModel, () =>
            {
                if (error != null)
                {
                    _dialogServices.LaunchDocumentErrorHandlingDialog(path, error);
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public Task SaveDocumentAsync(ChartlistDocument doc)
        {
            Exception error = null;
            FilePathInfo path = FilePathInfo.Empty;

            var task = _coordinator.ScheduleOnModel(() =>
            {
                _chartlistsMgr.SaveDocument(doc, out error);
                // The path is read after the save, so an error dialog shows the document's GUI
                // path as it stands after SaveDocument.
                path = doc.DocumentInfo.GuiFilePathInfo;
            });

            return _coordinator.ContinueOnUI(task, () =>
            {
                if (error != null)
                {
                    _dialogServices.LaunchDocumentErrorHandlingDialog(path, error);
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public Task DeleteDocumentAsync(FilePathInfo path)
        {
            Exception error = null;
            // The prompt runs synchronously on the calling thread, before anything is scheduled.
            // This state wrapper is built fresh from the State service and does not use _state.
            var state = _services.GetService<State>();
            var needsToSaveState = false;
            var documentState = new ControllerStateWrapper(state, _services.GetServiceOrThrow<IStaticResourceManager>());
            if (documentState.PromptToDeleteChartlist)
            {
                bool dontRemindThisSession = true;
                // Declining the prompt returns Tasks.NoOp, and nothing is deleted.
                if (!_dialogServices.LaunchPromptToDeleteDialog(path, out dontRemindThisSession))
                {
                    return Tasks.NoOp;
                }

                // If the user unticks the remind option, prompting is switched off and that choice
                // is persisted after the delete.
                if (!dontRemindThisSession)
                {
                    needsToSaveState = true;
                    documentState.PromptToDeleteChartlist = false;
                }
            }

            var task = _coordinator.ScheduleOnModel(() =>
            {
                _chartlistsMgr.DeleteDocument(path, out error);

                if (needsToSaveState)
                {
                    // State is saved on the model side, after DeleteDocument has run.
                    var manager = new StateManager();
                    manager.SaveApplicationState(state);
                }
            });

            return _coordinator.ContinueOnUI(task, () =>
            {
                if (error != null)
                {
                    _dialogServices.LaunchDocumentErrorHandlingDialog(path, error);
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Runs synchronously on the caller's thread and dereferences ActiveDocument, so an active
        /// document must exist.
        /// </summary>
        public void SetCurrentSelectedChartlistDocumentToWorkSpace()
        {
            var activeChartlistDocument = _chartlistsMgr.ActiveDocument;
            // An empty GUI path is recorded as the VIEWALL_CHARTLIST marker instead of an empty
            // string.
            var path = FilePathInfo.IsPathEmpty(activeChartlistDocument.DocumentInfo.GuiFilePathInfo) ? "VIEWALL_CHARTLIST" : activeChartlistDocument.DocumentInfo.GuiFilePathInfo.ToString();
            _state.State.SetString("ICS_WS_CURRENT_CHARTLIST", path, Globals.SettingsLevel_t.WS_LEVEL);
        }

        #endregion

        #region IBatchingServices Methods

        /// <summary>
        /// If the dialog returns no view model, or the view model yields no preferences, the result
        /// is Tasks.NoOp; otherwise the preferences are saved into the document.
        /// </summary>
        public Task EditDocumentBatchOptionsAsync(ChartlistDocument document)
        {
            Contract.Requires(document != null);

            var services = _services;
            return _coordinator
                .ScheduleOnUI(() =>
                {
                    BatchingDialogViewModel vm = services.GetServiceOrThrow<IDialogServices>().LaunchBatchOptionsDialog(document);
                    return vm?.GenerateBatchPreferences();
                })
                .Then(batchPreferences => batchPreferences != null
                    ? SaveBatchPreferencesToDocumentAsync(document, batchPreferences)
                    : Tasks.NoOp);
        }

        public Task SaveBatchPreferencesToDocumentAsync(ChartlistDocument document, BatchPreferences batchPreferneces)
        {
            Contract.Requires(document != null);
            Contract.Requires(batchPreferneces != null);

            // The document is changed on the calling thread before the save is queued. The new
            // options therefore stay on it even if the save reports an error.
            document.BatchOptions = batchPreferneces.BatchOptions;
            document.ExportOptions = batchPreferneces.ExportOptions;

            return SaveDocumentAsync(document);
        }
        #endregion
    }
}

/*
 * Loads and switches stylesets. The document manager's open calls run on the model thread through
 * the coordinator, and the outcome is handled on the UI thread. The initial load tries the state's
 * initial styleset, falls back to the default, records the result on the startup timer and reports
 * a failure in an error dialog. Opening from the dialog picks a path on the UI thread, opens it on
 * the model thread and stores a success as the workspace styleset. Locals captured by both lambdas
 * carry each result from the model step to the UI step.
 */
namespace BelreVo.Platform.Application.ICS.Application.Services
{
    using System;
    using System.ComponentModel.Composition;
    using System.Diagnostics.Contracts;
    using System.Threading.Tasks;

    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Model.DocumentsManager;

    using IcsApplicationStrings = BelreVo.Platform.Application.ICS.Application.IcsApplicationStrings;

    /// <summary>
    /// NonShared means MEF creates a separate instance for each import instead of sharing one.
    /// </summary>
    [Export(typeof(IStylesetsServices))]
    [PartCreationPolicy(CreationPolicy.NonShared)]
    public class StylesetsServices : IStylesetsServices
    {
        private readonly StylesetDocumentsManager _stylesetsMgr;
        private readonly Model.ICoordinator _coordinator;
        private readonly IDialogServices _dialogServices;
        private readonly Model.ControllerStateWrapper _state;
        private readonly IServiceProvider _services;

        [ImportingConstructor]
        public StylesetsServices([UIServices] IServiceProvider services,
                                 Model.ControllerStateWrapper state,
                                 StylesetDocumentsManager stylesetManager)
        {
            Contract.Requires(services != null);
            Contract.Requires(state != null);
            Contract.Requires(stylesetManager != null);

            _services = services;
            _state = state;
            _stylesetsMgr = stylesetManager;

            // The coordinator and dialog services are resolved once here from the UI service
            // provider and reused by every method.
            _coordinator = _services.GetServiceOrThrow<Model.ICoordinator>();
            _dialogServices = _services.GetServiceOrThrow<IDialogServices>();
        }

        public Task LoadInitialStylesetAsync()
        {
            // Both lambdas capture these locals. They are written in the model-thread action and
            // read in the UI continuation, which is scheduled after loadTask.
            Exception error = default(Exception);
            var intialLoadedStylesetPath = IO.FilePathInfo.Empty;
            var failedStylesetPath = IO.FilePathInfo.Empty;
            bool failbackToDefaultStyleset = false;

            var loadTask = _coordinator.ScheduleOnModel(() =>
            {
                try
                {
                    using (_services.GetService<Core.IStartupTimer>().CreateSnapshotScopeGuard("Loading default initial stylesets"))
                    {
                        IO.FilePathInfo initialStylesetPath = _state.InitialStylesetPath;
                        // OpenDocument reports failure through the out parameter rather than by
                        // throwing. Any non-null error triggers the fallback. Only FormatException
                        // is caught below; other exceptions escape the model-thread action.
                        _stylesetsMgr.OpenDocument(initialStylesetPath, out error);
                        if (error != null)
                        {
                            failbackToDefaultStyleset = true;
                            failedStylesetPath = initialStylesetPath;
                        }
                        else
                        {
                            intialLoadedStylesetPath = initialStylesetPath;
                        }
                    }
                }
                catch (FormatException formatError)
                {
                    error = formatError;
                    failbackToDefaultStyleset = true;
                    failedStylesetPath = _state.InitialStylesetPath;
                }

                // The fallback opens the default styleset. If that also fails, failedStylesetPath
                // becomes the default path and the loaded path stays Empty, while error still
                // holds the first failure. Example: initial fails and default succeeds, so the
                // message names the initial as failed and the default as loaded. If both fail, it
                // names the default as failed and Empty as loaded.
                if (failbackToDefaultStyleset)
                {
                    Exception defaultError = default(Exception);
                    _stylesetsMgr.OpenDocument(_state.DefaultStyleset, out defaultError);
                    if (defaultError != null)
                        failedStylesetPath = _state.DefaultStyleset;
                    else
                        intialLoadedStylesetPath = _state.DefaultStyleset;
                }

                // The timer gets the loaded path, which is Empty when both attempts failed.
                MarkTimerWithInitialStyleset(intialLoadedStylesetPath);
            });
            // The continuation is requested with OnlyOnRanToCompletion. It shows a dialog only
            // when a fallback happened. The dialog task it starts is not awaited, so the returned
            // task does not wait for the user.
            return _coordinator.ContinueOnUI(loadTask, () =>
            {
                var loadedStylesetPath = intialLoadedStylesetPath;

                if (failbackToDefaultStyleset)
                {
                    // Format arguments are, in order, a line break, the failed path and the path
                    // that was actually loaded.
                    string errorMessage = String.Format(IcsApplicationStrings.InitialStylesetLoadError, Environment.NewLine, failedStylesetPath.GetDisplayString(), loadedStylesetPath.GetDisplayString());
                    HandleLoadStylesetExceptionAsync(failedStylesetPath, error, errorMessage);
                }
            }, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Records the styleset path, with its signature, on the startup timer.
        /// </summary>
        void MarkTimerWithInitialStyleset(IO.FilePathInfo styleset)
        {
            _services.GetServiceOrThrow<Core.IStartupTimer>().StylesetPath = styleset.ToStringWithSignature();
        }

        /// <summary>
        /// Opens a <see cref="StylesetDocument"/> based on the user selection
        /// from the dialog and opens it in the system.
        /// </summary>
        public Task OpenStylesetAsync()
        {
            // The dialog runs on the UI thread, and its chosen path is passed to the path
            // overload. A cancelled or failed choice gives Empty, and the overload then opens
            // nothing.
            return _coordinator.ScheduleOnUI(() => ChooseStyleset()).Then(p =>
            {
                return OpenStylesetAsync(p);
            });
        }

        /// <summary>
        /// Opens a <see cref="StylesetDocument"/> with the specified file path
        /// and opens it in the system.
        /// </summary>
        /// <param name="stylesetPath">The path of the styleset to open.</param>
        public Task OpenStylesetAsync(IO.FilePathInfo stylesetPath)
        {
            IO.FilePathInfo loadedStylesetFilePathInfo = IO.FilePathInfo.Empty;
            Exception error = default(Exception);
            var loadTask = _coordinator.ScheduleOnModel(() =>
            {
                // Empty means there is nothing to open.
                if (IO.FilePathInfo.Empty == stylesetPath)
                    return;
                // The path is copied into the captured local so the UI continuation can name it in
                // an error dialog.
                loadedStylesetFilePathInfo = stylesetPath;
                _stylesetsMgr.OpenDocument(loadedStylesetFilePathInfo, out error);
            });

            return _coordinator.ContinueOnUI(loadTask, () =>
            {
                // An error shows the error dialog. A successful non-empty open is stored as the
                // workspace styleset. An Empty path leaves everything unchanged.
                if (error != null)
                {
                    HandleLoadStylesetExceptionAsync(loadedStylesetFilePathInfo, error);
                }
                else if (IO.FilePathInfo.Empty != stylesetPath)
                {
            // Only the workspace styleset in state changes here. Application state is saved only
            // by ChooseStyleset, and only when the user chose to make the document the default.
            SaveStylesetToWorkspace(loadedStylesetFilePathInfo);
                }
            }, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Must run on the UI thread, because VerifyUIAccess checks this. The dialog call returns a
        /// response, which is mapped to a path, or to Empty when nothing should be opened.
        /// </summary>
        public IO.FilePathInfo ChooseStyleset()
        {
            _coordinator.VerifyUIAccess();

            var resp = _dialogServices.LaunchOpenDialog(General.FileType.STYLESET);
            switch (resp.Status)
            {
                case Service.IcsServiceStatus.Success:
                    {
                        // When the user ticks the default option, the chosen path becomes the
                        // state's Styleset. The whole application state is then saved through a
                        // new StateManager before the path is returned.
                        if (resp.UseDocumentAsDefault)
                        {
                            _state.Styleset = resp.FilePath;
                            var manager = new Model.StateManager();
                            manager.SaveApplicationState(_state.State);
                        }

                        return resp.FilePath;
                    }
                case Service.IcsServiceStatus.Failure:
                    {
                        // A failure with no exception is wrapped in an InvalidOperationException
                        // carrying the response message, so the error dialog always receives an
                        // exception.
                        _dialogServices.LaunchDocumentErrorHandlingDialog(resp.FilePath, resp.Exception ?? new InvalidOperationException(resp.Message));
                        return IO.FilePathInfo.Empty;
                    }
                case Service.IcsServiceStatus.Cancel:
                    {
                        // nothing to do here.
                        return IO.FilePathInfo.Empty;
                    }
                // Any status other than Success, Failure or Cancel throws NotSupportedException.
                default:
                    throw new NotSupportedException();
            }
        }

        private void SaveStylesetToWorkspace(IO.FilePathInfo stylesetGuiFilePath)
        {
            _state.WorkspaceStyleset = stylesetGuiFilePath;
        }

        /// <summary>
        /// A null exception returns a no-op task, so callers can pass an error without checking it
        /// first. Otherwise the error dialog is queued on the UI thread, even when the caller is
        /// already there.
        /// </summary>
        private Task HandleLoadStylesetExceptionAsync(IO.FilePathInfo stylesetGuiFilePath, Exception loadStylesetEx, string errorMessage = null)
        {
            if (loadStylesetEx == null)
                return Core.Tasks.NoOp;

            return _coordinator.ScheduleOnUI(() =>
            {
                _dialogServices.LaunchDocumentErrorHandlingDialog(stylesetGuiFilePath, loadStylesetEx, errorMessage);
            });
        }

        /// <summary>
        /// Gets a copy of the current <see cref="StylesetDocument"/> running
        /// in the system.
        /// </summary>
        /// <returns>
        /// Returns a <see cref="Task"/> of type <see cref="StylesetDocument"/>
        /// which when resolved is the <see cref="StylesetDocument"/> with
        /// document authority.
        /// </returns>
        public Task<StylesetDocument> GetCurrentStylesetAsync()
        {
            // The copy is made on the model thread, so the caller gets a document it can edit
            // without changing the active one. It is null when no document is active.
            return _coordinator.ScheduleOnModel(() =>
            {
                var original = _stylesetsMgr.ActiveDocument;
                if (original != null)
                {
                    original = StylesetDocument.CopyDocument(original, original.DocumentInfo);
                }
                return original;
            });
        }

        /// <summary>
        /// Opens the passed <see cref="StylesetDocument"/> in the system.
        /// 
        /// This method does not prompt the user for anything or further
        /// handle errors.
        /// </summary>
        /// <param name="styleset">
        /// The styleset to open.
        /// 
        /// This <see cref="StylesetDocument"/> can be obtained by first
        /// calling GetCurrentStylesetAsync and then making any in-memory
        /// modifications to it.
        /// </param>
        public Task LoadStylesetAsync(StylesetDocument styleset)
        {
            // The open error is returned as the task's result instead of being thrown. The
            // follow-up step passes it to the handler, which does nothing when it is null.
            var loadDocumentTask = _coordinator.ScheduleOnModel(() =>
            {
                Exception error;
                _stylesetsMgr.OpenDocument(styleset, out error);
                return error;
            });
            return loadDocumentTask.Then(e => HandleLoadStylesetExceptionAsync(styleset.DocumentInfo.GuiFilePathInfo, e));
        }
    }
}

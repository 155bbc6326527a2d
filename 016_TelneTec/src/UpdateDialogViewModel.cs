/*
 * Drives the retirement-update dialog. The constructor starts an update on the online components
 * monitor, and the monitor's events either change the status line shown to the user or pick the
 * next view. StatusLine only moves between checking, downloading and applying texts, while
 * NextView decides where the dialog ends up. NextView accepts only its first assignment and hands
 * it straight to the owning ApplicationViewModel, so whichever event sets it first wins and later
 * events cannot replace it.
 */
using GalaSoft.MvvmLight;
using System;
using Newtonsoft.Json;
using BelreVo.Platform.Presentation;
using BelreVo.Platform.DataServices;
using BelreVo.Interop.TaldeTor;
using BelreVo.Interop.OnlineComponentsAPI;
using System.IO;

namespace TelneTec
{
    public class UpdateDialogViewModel : ViewModelBase
    {
        #region Constructors

        /// <summary>
        /// Starts the retirement update on the online components monitor; its events move the
        /// dialog on. A null customErrorMessage shows the standard message when no update comes.
        /// </summary>
        public UpdateDialogViewModel(ApplicationViewModel appViewModel, string customErrorMessage)
        {
            // AppViewModel is assigned first because the NextView setter writes through it
            // whenever an event handler picks a view.
            AppViewModel = appViewModel;
            _customErrorMessage = customErrorMessage;
            StatusLine = "CHECKING FOR UPDATES";

            _ocMon = new TaldeTorCoClassClass();
            _ocMon.OnPatchDownloadStarted += OnPatchDownloadStarted;
            _ocMon.OnPatchDownloadComplete += OnPatchDownloadComplete;
            _ocMon.OnOCUpdateReady += OnOCUpdateComplete;
            _ocMon.OnMsiDownloadStarted += OnMsiDownloadStarted;
            _ocMon.OnMsiDownloadComplete += OnMSIUpdateComplete;
            _ocMon.OnNoUpdate += OnNoUpdate;
            _ocMon.OnUpdateFailed += OnUpdateFailed;
            // Handlers are attached before RetirementUpdate is called, so any event it raises,
            // even during the call, already reaches them.
            _ocMon.RetirementUpdate();
        }

        #endregion

        #region Event Members

        private void OnPatchDownloadStarted()
        {
            StatusLine = "DOWNLOADING UPDATES";
        }

        private void OnPatchDownloadComplete()
        {
            StatusLine = "APPLYING UPDATES";
        }

        private void OnOCUpdateComplete()
        {
            NextView = new OCUpdateReadyViewModel();
        }

        private void OnMsiDownloadStarted()
        {
            var adminService = new AlvatecAdminService();
            var userInfo = adminService.GetCAccessInfo(); 

            // check H3 codes to make sure Update MSI button should be enabled
            if ((userInfo.HasCode("00NUP") && !userInfo.HasCode("00NUO")) ||
                !_ocMon.UserCanRunUpdate())
            {
                // The method does not return here, so the status still changes to downloading
                // below. Once CannotUpdateViewModel is set, a later MSI completion cannot replace
                // it.
                NextView = new CannotUpdateViewModel();
            }

            StatusLine = "DOWNLOADING UPDATES";
        }

        private void OnMSIUpdateComplete()
        {
            // A null or empty installer path is treated as a failed download and shows the
            // retirement error.
            _ocMon.GetLatestMSIPath(out string installerPath);
            if (!string.IsNullOrEmpty(installerPath))
            {
                NextView = new MsiUpdateReadyViewModel(installerPath);
            }
            else
            {
                NextView = new ErrorViewModel("This version of Contoso Terminal has been retired and there has been a problem downloading the latest update.");
            }
        }

        private void OnNoUpdate()
        {
            bool successfulSwap;
            try
            {
                var pendingUpgradeConfig = new ConfigFileClass();
                pendingUpgradeConfig.LoadPendingUpgradeConfig();

                string pendingUpgradeVersion = pendingUpgradeConfig.GetHeaderKeyValue("VERSION");

                var currentConfig = new ConfigFileClass();
                currentConfig.LoadFromUsersCurrentConfig(true);

                string currentVersion = currentConfig.GetHeaderKeyValue("VERSION");

                // Equal versions, compared ignoring case, mean the pending config was not swapped
                // in, so there is nothing to apply. A differing version means it was, and the
                // process-closing view follows.
                if (pendingUpgradeVersion.Equals(currentVersion, StringComparison.CurrentCultureIgnoreCase))
                {
                    successfulSwap = false;
                }
                else
                {
                    successfulSwap = true;
                }
            }
            catch (FileNotFoundException)
            {
                // A missing config file counts the same as an unchanged version. Other exceptions
                // are not caught here.
                successfulSwap = false;
            }

            if (successfulSwap)
            {
                NextView = new OCUpdateReadyViewModel();
            }
            else if (string.IsNullOrEmpty(_customErrorMessage))
            {
                // With no custom message from the caller, the standard retirement error is shown
                // instead.
                NextView = new ErrorViewModel("This version of Contoso Terminal has been retired and there has been a problem downloading the latest update.");
            }
            else
            {
                NextView = new ErrorViewModel(_customErrorMessage);
            }
        }

        private void OnUpdateFailed()
        {
            NextView = new ErrorViewModel("This version of Contoso Terminal has been retired and there has been a problem downloading the latest update.");
        }
        #endregion

        #region Properties
        private TaldeTorCoClassClass _ocMon;
        public string StatusLine
        {
            get { return _status; }
            private set
            {
                _status = value;
                RaisePropertyChanged("StatusLine");
            }
        }

        public ApplicationViewModel AppViewModel { get; set; }

        private string _customErrorMessage;

        private string _status;

        private ViewModelBase _nextView;

        public ViewModelBase NextView
        {
            get
            {
                return _nextView;
            }
            private set
            {
                //don't overwrite it if we are waiting for something.
                if (_nextView == null)
                {
                    // Once a view is stored it stays, so later events, such as a failure after a
                    // success, are ignored rather than swapping the screen.
                    _nextView = value;
                    AppViewModel.CurrentViewModel = _nextView;
                }
            }
        }
        #endregion
    }
}

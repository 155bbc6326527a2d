/*
 * Chooses the status message shown in place of detail content. Refresh disposes any previous
 * message, then tests conditions in a fixed order: a missing connection comes first, then a wrong
 * view, then the host application, selection and feature checks. When none applies, StatusMessage
 * stays null. The connect command is static and lazily created, so all instances share one command
 * that calls FdsApi.LogOn. Disposal releases the current message.
 */
using System;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Detail.Properties;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    public class StatusMessageControlViewModel : ViewModelBase
    {
        private StatusMessageViewModel _statusMessageViewModel;

        public void Refresh(bool isConnected, bool isCorrectView = true)
        {
            try
            {
                // Disposing before replacing keeps at most one live message. Setting the property
                // to null also notifies the view, even if no new message follows.
                if (StatusMessage != null)
                {
                    StatusMessage.Dispose();
                    StatusMessage = null;
                }
                if (!isConnected)
                {
                    StatusMessage = new ClickHereStatusMessageViewModel(
                        Resources.YouAreNotConnectedToBelrevo,
                        Resources.ClickhereToConnect,
                        ConnectToBelreVo,
                        "",
                        "");
                    return;
                }
                if (!isCorrectView)
                {
                    StatusMessage = new StatusMessageViewModel(Resources.DetailNotAvailable);
                    return;
                }
                // A PowerPoint host, an SDM link selection, or an inactive RalroMexXLink feature
                // each shows the not-available message. Otherwise no message is shown.
                if (Globals.OfficeAppInfo.Name == "Microsoft PowerPoint" ||
                    Globals.ContextManager.CurrentSelectionContext == ContextSelectionType.SDMLink ||
                    !AtlasProductValidity.IsAtlasFeatureActive("RalroMexXLink"))
                {
                    StatusMessage = new StatusMessageViewModel(Resources.DetailNotAvailable);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public StatusMessageViewModel StatusMessage
        {
            get { return _statusMessageViewModel; }
            set
            {
                _statusMessageViewModel = value;
                OnPropertyChanged("StatusMessage");
            }
        }
        
        private static ICommand _connectToBelreVo;

        public static ICommand ConnectToBelreVo
        {
            get
            {
                return _connectToBelreVo ?? (_connectToBelreVo = new RelayCommand(delegate(object o)
                    {
                        FdsApi.LogOn();
                    }));
            }
        }

        protected override void OnDispose()
        {
            if (StatusMessage != null)
            {
                StatusMessage.Dispose();
                StatusMessage = null;
            }
            
            base.OnDispose();
        }
    }
}

/*
 * Links the dialog window and the browser view model through the MvvmLight default Messenger.
 * Notifications addressed to this instance become browser calls, a close query gets a yes or no
 * reply, and the browser's Close event becomes a CloseDialogWindow notification.
 */
using System;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Dialogs
{
    internal sealed class HtmlDialogViewModel : ViewModelBase
    {
        private BrowserControlViewModel _browser;


        public HtmlDialogViewModel()
        {
            RegisterForNotificationMessages();
        }

        private void RegisterForNotificationMessages()
        {
            Messenger.Default.Register<NotificationMessage>(this, nm =>
            {
                // Every dialog uses the same default Messenger, so notifications targeted at
                // another instance are ignored.
                if(nm.Target != this) return;
                switch (nm.Notification)
                {
                    case "ScreenPositionChanged":
                        _browser.NotifyScreenPositionChanged();
                        break;
                    case "WindowClosing":
                        CheckShouldCloseAndSendReply(nm.Sender);
                        break;
                    case "WindowResized":
                        _browser.InvalidateCurrentSizes();
                        break;
                    case "WindowOpened":
                        _browser.NotifyReadyForFocus();
                        break;
                }
            });
        }

        private void CheckShouldCloseAndSendReply(object sender)
        {
            // The reply is addressed back to the window that sent WindowClosing; NoDontClose means
            // the browser vetoed the close.
            var reply = _browser.InterceptClose() ? "NoDontClose" : "YesClose";
            Messenger.Default.Send(new NotificationMessage(this, sender, reply));
        }

        public BrowserControlViewModel Browser
        {
            get { return _browser; }
            // The message handlers dereference _browser, so it must be assigned before
            // notifications arrive. Each assignment adds another Close handler.
            set 
            {
                _browser = value;
                _browser.Close += _browser_Close;
                RaisePropertyChanged("Browser");
            }
        }

        void _browser_Close(object sender, EventArgs e)
        {
            Messenger.Default.Send(new NotificationMessage(this, "CloseDialogWindow"));
        }
    }
}

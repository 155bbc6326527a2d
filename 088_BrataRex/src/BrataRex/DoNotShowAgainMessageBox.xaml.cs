/*
 * Shows a modal message box with a "do not show again" checkbox and returns which button closed
 * it. Callers go through the static ShowDialog, which builds the window through the private
 * constructor, shows it modally and then reads the _result field that the OK and Cancel handlers
 * set before closing. When OK is clicked with the box checked, the caller-supplied action runs
 * before the window closes. A global silent mode skips the window entirely and answers at once.
 */
using System;
using System.Windows;
using EvtaTra.Utilities;

namespace BrataRex
{
    /// <summary>
    /// Interaction logic for DoNotShowAgainMessageBox.xaml
    /// </summary>
    public partial class DoNotShowAgainMessageBox
    {
        private readonly Action _doNotShowAgainAction;
        /// <summary>
        /// Starts as Cancel, so closing the window any way other than the OK button, such as the
        /// title bar close, reports Cancel.
        /// </summary>
        private MessageBoxResult _result = MessageBoxResult.Cancel;

        private DoNotShowAgainMessageBox(string message, string title, Action doNotShowAgainAction, MessageBoxButton style, IntPtr owner)
        {
            try
            {
                // A zero owner falls back to the process main window handle; a failure here is
                // only logged and the dialog is still built.
                this.SetOwner(owner != IntPtr.Zero ? owner : System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle);
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to set owner of the message box", ex);
            }
            // InitializeComponent must run before TxtMessage, BtnOk and the other named elements
            // below are touched, since it creates them.
            InitializeComponent();
            _doNotShowAgainAction = doNotShowAgainAction;
            TxtMessage.Text = message;
            BtnOk.Click += BtnOkOnClick;
            BtnCancel.Click += BtnCancelOnClick;
            Title = title;

            // Other styles, such as YesNo, are only logged, so both buttons keep whatever
            // visibility the markup gives them.
            switch (style)
            {
                case MessageBoxButton.OK:
                    BtnOk.Visibility = Visibility.Visible;
                    BtnCancel.Visibility = Visibility.Collapsed;
                    break;
                case MessageBoxButton.OKCancel:
                    BtnOk.Visibility = Visibility.Visible;
                    BtnCancel.Visibility = Visibility.Visible;
                    break;
                default:
                    Logger.LogError("style is not supported for this type of message box yet: " + style);
                    break;
            }
        }

        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);

            try
            {
                this.SetDefaultBelreVoIcon();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void BtnCancelOnClick(object sender, RoutedEventArgs routedEventArgs)
        {
            try
            {
                _result = MessageBoxResult.Cancel;
                Close();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        private void BtnOkOnClick(object sender, RoutedEventArgs routedEventArgs)
        {
            try
            {
                // IsChecked is a nullable bool; an indeterminate null state skips the action just
                // like unchecked.
                if (ChkDoNotShow.IsChecked != null)
                {
                    if (ChkDoNotShow.IsChecked.Value)
                    {
                        // A failing action is logged and swallowed, so the user still gets OK and
                        // the dialog closes.
                        try
                        {
                            _doNotShowAgainAction.Invoke();
                        }
                        catch (Exception e)
                        {
                            Logger.LogError(e);
                        }
                    }
                }

                _result = MessageBoxResult.OK;

                Close();
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        public static MessageBoxResult ShowDialog(string message, string title, Action doNotShowAgainAction, MessageBoxButton style, IntPtr parent)
        {
            try
            {
                // In silent mode no window is built and the caller gets an affirmative answer: OK
                // for OK and OKCancel, Yes for YesNo and YesNoCancel.
                if (UIExtensions.IsGlobalMsgBoxSilentModeOn)
                {
                    switch (style)
                    {
                        case MessageBoxButton.OK:
                            return MessageBoxResult.OK;
                        case MessageBoxButton.OKCancel:
                            return MessageBoxResult.OK;
                        case MessageBoxButton.YesNoCancel:
                        case MessageBoxButton.YesNo:
                            return MessageBoxResult.Yes;
                        default:
                            return MessageBoxResult.OK;
                    }
                }

                var dialog = new DoNotShowAgainMessageBox(message, title, doNotShowAgainAction, style, parent);
                dialog.ShowDialog();

                // Read after the modal ShowDialog returns, once a button handler or a plain close
                // has ended the dialog.
                return dialog._result;
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                // Any failure while building or showing the dialog reports Cancel.
                return MessageBoxResult.Cancel;
            }
        }
    }
}

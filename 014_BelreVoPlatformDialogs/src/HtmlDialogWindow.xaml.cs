/*
 * Code-behind for a WPF dialog window that talks to its view model only through the MvvmLight
 * default messenger. It listens for notification messages and acts only on those whose sender is
 * its own DataContext. It broadcasts window events (close requests, moves, resizes and first
 * render) with the window as sender and the DataContext as target.
 */
namespace BelreVo.Platform.Dialogs
{
    using System;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Media;
    using BelreVo.Platform.Dialogs.Properties;
    using GalaSoft.MvvmLight.Messaging;

    internal partial class HtmlDialogWindow
    {
        public HtmlDialogWindow()
        {
            this.RegisterForNotificationMessages();

            this.InitializeComponent();
        }

        private void RegisterForNotificationMessages()
        {
            Messenger.Default.Register<NotificationMessage>(this, nm =>
            {
                // The messenger may invoke this callback from any thread, so the work is queued
                // onto the window's dispatcher before the window is touched.
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    // All dialogs share Messenger.Default, so messages from any other view model
                    // are ignored.
                    if (nm.Sender != this.DataContext)
                    {
                        return;
                    }

                    switch (nm.Notification)
                    {
                        case "CloseDialogWindow":
                            this.OnCloseDialogWindowMessageReceived();
                            break;
                        case "YesClose":
                            this.YepClose();
                            break;
                        // NoDontClose is accepted and deliberately leaves the window open.
                        case "NoDontClose":
                            break;
                    }
                }));
            });
        }

        private void OnCloseDialogWindowMessageReceived()
        {
            this.Close();
        }

        private void CloseBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
            e.Handled = true;
        }

        /// <summary>
        /// The close command does not close the window itself. It only reports WindowClosing, and
        /// the window closes later when a YesClose or CloseDialogWindow message comes back.
        /// </summary>
        private void CloseBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            Messenger.Default.Send(new NotificationMessage(this, this.DataContext, "WindowClosing"));
        }

        private void YepClose()
        {
            this.Close();
        }

        /// <summary>
        /// Repaints the window and reports every move to the view model as ScreenPositionChanged.
        /// </summary>
        protected override void OnLocationChanged(EventArgs e)
        {
            this.InvalidateVisual();
            Messenger.Default.Send(new NotificationMessage(this, this.DataContext, "ScreenPositionChanged"));
        }

        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            Messenger.Default.Send(new NotificationMessage(this, this.DataContext, "WindowResized"));
        }

        private void Window_ContentRendered(object sender, EventArgs e)
        {
            Messenger.Default.Send(new NotificationMessage(this, this.DataContext, "WindowOpened"));
        }

        /// <summary>
        /// Only Carbon and Quartz change the look, using brushes from this window's resources; any
        /// other value leaves the background and border unchanged.
        /// </summary>
        public void setTheme(string color)
        {
            if (color == "Carbon")
            {
                this.Background = (Brush)this.Resources["Gray01Brush"];
                this.BorderBrush = (Brush)Brushes.Black;
            }
            else if (color == "Quartz")
            {
                this.Background = (Brush)this.Resources["BlueGradientTB05"];
                this.BorderBrush = (Brush)this.Resources["Gray07Brush"];
            }
        }
    }
}

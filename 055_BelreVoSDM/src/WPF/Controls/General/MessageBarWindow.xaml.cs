/*
 * A message bar window laid over the bottom of a given rectangle of its parent window. It shows
 * one InformationBarViewModel at a time and closes itself five seconds after the latest message.
 * Each ShowMessage swaps the data context and restarts a single one-shot timer. The timer fires on
 * a pool thread, so the close is posted back to the window's dispatcher. A state change of the
 * parent window drops the timer, and the size handlers keep the bar's width, left edge and bottom
 * edge on the rectangle.
 */
using System;
using System.Windows;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using System.Threading;
using System.Windows.Threading;

namespace BelreVo.SDM.WPF.Controls.General
{
    /// <summary>
    /// Interaction logic for MessageBarWindow.xaml
    /// </summary>
    public partial class MessageBarWindow
    {
        #region Private Members

        /// <summary>
        /// Held in a field so the one-shot timer stays referenced until it fires or is disposed.
        /// </summary>
        private Timer _autoCloseTimer;
        private InformationBarViewModel _viewModel;
        #endregion

        #region Public Members

        public MessageBarWindow()
        {
            this.InitializeComponent();
        }

        /// <param name="parentWindow">The window the message will be overlayed</param>
        /// <param name="fillingRect">The rect on which to draw this message window</param>
        public MessageBarWindow(Window parentWindow, Rect fillingRect, InformationBarViewModel viewModel)
            : base(fillingRect, parentWindow)
        {
            InitializeComponent();
            InitializeUiState();
            Owner = _parentWindow;
            ShowMessage(viewModel);
        }

        public bool IsClosed { get; private set; }

        public void ShowMessage(InformationBarViewModel viewModel)
        {
            _viewModel = viewModel;
            DataContext = _viewModel;
            if (_autoCloseTimer != null)
            {
                // Restarts the countdown, so a message at 0 s followed by another at 3 s closes
                // the bar at 8 s. A period of -1 means the timer does not repeat.
                _autoCloseTimer.Change(5000, -1);
            }
            else
            {

                _autoCloseTimer = new Timer(state =>
                {
                    Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                    {
                        Close();
                        IsClosed = true;
                    }));
                }, null, 5000/* one fire */, -1);
            }
        }

        protected override void ParentWindowOnStateChanged(object sender, System.EventArgs eventArgs)
        {
            base.ParentWindowOnStateChanged(sender, eventArgs);
            if (_autoCloseTimer != null)
            {
                // Disposed and nulled, so a later ShowMessage starts a new timer.
                _autoCloseTimer.Dispose();
                _autoCloseTimer = null;
            }
        }

        protected override void UiUpdateOnInitialize()
        {
            base.UiUpdateOnInitialize();
            Width = FillingRect.Width;
            Left = FillingRect.Left;
        }

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            // Keeps the bottom edge fixed. With FillingRect.Bottom at 600 and ActualHeight at 40,
            // Top becomes 560.
            Top = FillingRect.Bottom - ActualHeight;
        }
        #endregion
    }
}

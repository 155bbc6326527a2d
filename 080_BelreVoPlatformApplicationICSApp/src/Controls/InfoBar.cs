using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>Interaction logic for InfoBar.xaml</summary>
    public partial class InfoBar : UserControl
    {
        // How long until the Info Bar auto-closes?
        private static readonly TimeSpan AutoCloseTimeout = TimeSpan.FromSeconds(20);

        // The timer to auto-close the InfoBar.
        private readonly DispatcherTimer _autoCloseTimer;

        /// <summary>
        /// Identifies the <see cref="MessageBeforeLink"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty MessageBeforeLinkProperty = DependencyProperty.Register(
            "MessageBeforeLink",
            typeof(string),
            typeof(InfoBar));

        /// <summary>
        /// Identifies the <see cref="MessageAfterLink"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty MessageAfterLinkProperty = DependencyProperty.Register(
            "MessageAfterLink",
            typeof(string),
            typeof(InfoBar));

        /// <summary>
        /// Identifies the <see cref="LinkText"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty LinkTextProperty = DependencyProperty.Register(
            "LinkText",
            typeof(string),
            typeof(InfoBar));

        /// <summary>
        /// Identifies the <see cref="Details"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty DetailsProperty = DependencyProperty.Register(
            "Details",
            typeof(string),
            typeof(InfoBar));

        /// <summary>
        /// Identifies the <see cref="IsMessageVisible"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty IsMessageVisibleProperty = DependencyProperty.Register(
            "IsMessageVisible",
            typeof(bool),
            typeof(InfoBar),
            new FrameworkPropertyMetadata(
                false, // Default value.
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                (d, e) => ((InfoBar)d).OnIsMessageVisibleChanged(e)));

        /// <summary>
        /// Initializes a new instance of the <see cref="InfoBar" /> class.
        /// </summary>
        public InfoBar()
        {
            InitializeComponent();

            // Create this here and don't let the user start it.
            _autoCloseTimer = new DispatcherTimer(
                AutoCloseTimeout,
                DispatcherPriority.Normal,
                OnAutoCloseTimerFired,
                Dispatcher);

            // The constructor used here starts the timer straight away, so it is stopped at once.
            // Otherwise the bar could close itself before it is ever shown.
            _autoCloseTimer.Stop();
        }

        /// <summary>
        /// Gets or sets localized text to display before the customer-clickable link.
        /// </summary>
        public string MessageBeforeLink
        {
            get { return (string)GetValue(MessageBeforeLinkProperty); }
            set { SetValue(MessageBeforeLinkProperty, value); }
        }

        /// <summary>
        /// Gets or sets localized text to display after the customer-clickable link.
        /// </summary>
        public string MessageAfterLink
        {
            get { return (string)GetValue(MessageAfterLinkProperty); }
            set { SetValue(MessageAfterLinkProperty, value); }
        }

        /// <summary>
        /// Gets or sets localized text for the customer-clickable link.
        /// </summary>
        public string LinkText
        {
            get { return (string)GetValue(LinkTextProperty); }
            set { SetValue(LinkTextProperty, value); }
        }

        /// <summary>
        /// Gets or sets localized expanded details for the message, if it has them.
        /// </summary>
        public string Details
        {
            get { return (string)GetValue(DetailsProperty); }
            set { SetValue(DetailsProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the message is visible.
        /// </summary>
        public bool IsMessageVisible
        {
            get { return (bool)GetValue(IsMessageVisibleProperty); }
            set { SetValue(IsMessageVisibleProperty, value); }
        }

        /// <summary>
        /// Gets or sets the command that is executed when the info bar link is clicked.
        /// </summary>
        public ICommand InfoBarClickCommand
        {
            get { return (ICommand)GetValue(InfoBarClickCommandProperty); }
            set { SetValue(InfoBarClickCommandProperty, value); }
        }

        /// <summary>
        /// Identifies the <see cref="InfoBarClickCommand"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty InfoBarClickCommandProperty = 
            DependencyProperty.Register("InfoBarClickCommand",
            typeof(ICommand),
            typeof(InfoBar),
            new PropertyMetadata(null));

        /// <summary>
        /// Called when the <see cref="IsMessageVisibleProperty"/> changes.
        /// If it becomes visible, we need to see how long it should stay visible.
        /// If the user is hovering over it, we don't start the timer yet.
        /// </summary>
        /// <param name="e">Event data.</param>
        private void OnIsMessageVisibleChanged(DependencyPropertyChangedEventArgs e)
        {
            // Stops the timer on every change, so becoming hidden cancels any pending tick.
            // Starting while hovering is left to OnMouseLeave.
            _autoCloseTimer.Stop();
            if (IsMessageVisible && !IsMouseOver)
            {
                // Start after the Stop above waits the full interval, so showing the bar again
                // gives it a fresh 20 seconds.
                _autoCloseTimer.Start();
            }
        }

        /// <summary>
        /// Called when the <see cref="_autoCloseTimer"/> has timed out.
        /// At that point hides the info bar.
        /// </summary>
        /// <param name="sender">Event source.</param>
        /// <param name="e">Event data.</param>
        private void OnAutoCloseTimerFired(object sender, EventArgs e)
        {
            // Setting this property runs the change handler. The value is false there, so the
            // timer is not restarted before the stop below.
            IsMessageVisible = false;
            // Stops the timer so it fires once per showing instead of every 20 seconds.
            _autoCloseTimer.Stop();
        }

        /// <summary>
        /// Called when the user clicks the X button.
        /// </summary>
        /// <param name="sender">Event source.</param>
        /// <param name="e">Event data.</param>
        private void OnDismissButtonClick(object sender, RoutedEventArgs e)
        {
            // The timer is not stopped here; the change handler run by setting false stops it.
            IsMessageVisible = false;
        }

        /// <summary>
        /// Called when the mouse pointer enters this control.
        /// Turns off the auto-dismiss timer.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);

            // Pauses the auto-close while the pointer is over the bar. After a Stop, the next
            // Start waits the full timeout again.
            _autoCloseTimer.Stop();
        }

        /// <summary>
        /// Called when the mouse pointer leaves this control.
        /// Turns on the auto-dismiss timer, if the control is visible.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);

            // Restarts only while the bar is shown, so moving over a hidden bar never arms the
            // timer.
            if (IsMessageVisible)
            {
                _autoCloseTimer.Start();
            }
        }
    }
}

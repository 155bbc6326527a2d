namespace BelreVo.Platform.Application.ICS.Coi
{
    #region Using Directives

    using System;
    using System.Diagnostics.Contracts;
    using System.Windows;
    using System.Windows.Interop;
    using BelreVo.Platform.Application.ICS.Application.Services;

    #endregion

    /// <summary>
    /// The EditChartWindow hosts chart editing and can own other
    /// application windows.
    /// </summary>
    public partial class EditChartWindow : IApplicationWindow
    {
        #region Dependency Properties

        /// <summary>
        /// The dependency property for the <see cref="ToolbarVisible"/> property.
        /// </summary>
        public static readonly DependencyProperty ToolbarVisibleProperty =
            DependencyProperty.Register(
                "ToolbarVisible",
                typeof(bool),
                typeof(EditChartWindow),
                new FrameworkPropertyMetadata(true));

        #endregion

        /// <summary>
        /// Gets the window handle.
        /// </summary>
        public IntPtr Handle
        {
            // The handle is zero until the window has been shown or its source created.
            get { return (new WindowInteropHelper(this)).Handle; }
        }

        /// <summary>
        /// Gets or sets whether the toolbar is visible.
        /// </summary>
        public bool ToolbarVisible
        {
            get { return (bool)this.GetValue(ToolbarVisibleProperty); }
            set { this.SetValue(ToolbarVisibleProperty, value); }
        }

        /// <summary>
        /// Gets whether the form was accepted.
        /// </summary>
        public bool? Result { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="EditChartWindow"/> class.
        /// </summary>
        public EditChartWindow()
        {
            this.InitializeComponent();
            // Applied after InitializeComponent so the text options reach the loaded visual tree.
            BelreVo.Platform.ApplicationInterface.WpfComponentApplication.SetDefaultTextOptions(this);
        }

        /// <summary>
        /// Makes the specified window owned by this window.
        /// </summary>
        /// <param name="window">The window to reparent.</param>
        public void ReparentWindow(Window window)
        {
            Contract.Requires(window != null);
            // Owned windows stay above this window and close with it.
            window.Owner = this;
        }

        #region PRIVATE METHODS

        /// <summary>
        /// Called when the OK button is clicked.
        /// </summary>
        private void OnOkClicked(object sender, RoutedEventArgs e)
        {
            // Result is set before Close so OnClosed sees the accepted value and keeps it.
            this.Result = true;
            this.Close();
        }

        /// <summary>
        /// Called when the Cancel button is clicked.
        /// </summary>
        private void OnCancelClicked(object sender, RoutedEventArgs e)
        {
            this.Result = false;
            this.Close();
        }

        /// <inheritdoc/>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);

            // Closing by any other means, such as the title bar, leaves Result null; it is
            // reported as not accepted so callers never see null after close.
            if (this.Result == null)
                this.Result = false;
        }

        #endregion

        #region IApplicationWindow Members

        /// <summary>
        /// Explicit interface events forward to the window's own events, so subscribers attach to
        /// the WPF window directly.
        /// </summary>
        event EventHandler IApplicationWindow.Activated
        {
            add { this.Activated += value; }
            remove { this.Activated -= value; }
        }

        event EventHandler IApplicationWindow.Deactivated
        {
            add { this.Deactivated += value; }
            remove { this.Deactivated -= value; }
        }

        double IApplicationWindow.Width
        {
            get
            {
                // The contract promises a non-negative width to interface callers; a WPF width
                // left unset is NaN.
                Contract.Ensures(Contract.Result<double>() >= 0);
                return this.Width;
            }
            set
            {
                // Negative sizes are rejected before they reach the WPF property.
                Contract.Requires(value >= 0);
                this.Width = value;
            }
        }

        double IApplicationWindow.Height
        {
            get
            {
                Contract.Ensures(Contract.Result<double>() >= 0);
                return this.Height;
            }
            set
            {
                Contract.Requires(value >= 0);
                this.Height = value;
            }
        }

        string IApplicationWindow.Title
        {
            get
            {
                // Callers through the interface may rely on the title never being null.
                Contract.Ensures(Contract.Result<string>() != null);
                return this.Title;
            }
            set
            {
                Contract.Requires(value != null);
                this.Title = value;
            }
        }

        #endregion

    }
}

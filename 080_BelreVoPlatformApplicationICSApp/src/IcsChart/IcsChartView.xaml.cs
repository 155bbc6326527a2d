using System;
using System.Windows;
using System.Windows.Controls;

using BelreVo.Platform.Application.ICS.Application.Plugins;

using WPFControls = System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// Interaction logic for IcsChartView.xaml
    /// </summary>
    public partial class IcsChartView : WPFControls.UserControl
    {
        private TopPanelPlugin _topPanelPlugin;
        private IcsChartViewModel _viewModel;
        private bool _isDisposed;

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsChartView"/> class.
        /// </summary>
        public IcsChartView()
        {
            this.InitializeComponent();
            this.DataContextChanged += this.OnDataContextChanged;
        }

        /// <summary>
        /// On data context changed
        /// </summary>
        /// <param name="sender">The sender</param>
        /// <param name="args">The args</param>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            this._viewModel = (IcsChartViewModel)args.NewValue;
            if (this._viewModel == null)
            {
                return;
            }

            // The shared chart control can have only one parent, so it is detached from any other
            // ContentControl before being hosted here.
            if (this._viewModel.ChartControl.Parent != null && this._viewModel.ChartControl.Parent != this._ChartHost)
            {
                (this._viewModel.ChartControl.Parent as WPFControls.ContentControl).Content = null;
            }

            this._ChartHost.Content = this._viewModel.ChartControl;
        }

        /// <summary>
        /// On drag complete
        /// </summary>
        /// <param name="sender">The sender</param>
        /// <param name="args">The args</param>
        private void OnDragComplete(object sender, RoutedEventArgs args)
        {
            // A splitter drag may leave the panel narrower than its minimum; this restores at
            // least RightPanelMinWidth, e.g. 40 with a minimum of 120 becomes 120.
            this._viewModel.RightPanelWidth = Math.Max(this._viewModel.RightPanelWidth, this._viewModel.RightPanelMinWidth);
        }

        private void DisposeTopPanelPlugin()
        {
            if (this._topPanelPlugin != null)
            {
                this._topPanelPlugin.Dispose();
                this._topPanelPlugin = null;
            }
        }

        /// <summary>
        /// Disposes of managed and unmanaged resources
        /// </summary>
        public void Dispose()
        {
            if (!this._isDisposed)
            {
                // Set before disposing the plugin so a repeat call does nothing.
                this._isDisposed = true;
                this.DisposeTopPanelPlugin();
            }
        }

    }
}

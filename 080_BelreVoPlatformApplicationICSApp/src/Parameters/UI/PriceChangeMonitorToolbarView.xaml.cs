namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    /// <summary>
    /// Interaction logic for PriceChangeMonitorToolbarView.xaml
    /// </summary>
    public partial class PriceChangeMonitorToolbarView
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PriceChangeMonitorToolbarView"/> class.
        /// </summary>
        public PriceChangeMonitorToolbarView()
        {
            // Loads the XAML-defined toolbar; it takes its values from its DataContext.
            InitializeComponent();
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.ChartCreation
{
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for ChartCreatorPanelView.xaml
    /// </summary>
    public partial class ChartCreatorPanelView
    {
        /// <summary>
        /// Constructor for the ChartCreatorPanelView
        /// </summary>
        public ChartCreatorPanelView()
        {
            // The panel has no behavior beyond its XAML.
            this.InitializeComponent();
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SeriesOptions
{
    using System.Diagnostics.CodeAnalysis;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for TechnicalParametersOptionsView.xaml
    /// </summary>
    public partial class TechnicalParametersOptionsView : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TechnicalParametersOptionsView" /> class.
        /// </summary>
        public TechnicalParametersOptionsView()
        {
            // Loads the XAML-defined layout for the technical parameters list.
            this.InitializeComponent();
        }
    }
}

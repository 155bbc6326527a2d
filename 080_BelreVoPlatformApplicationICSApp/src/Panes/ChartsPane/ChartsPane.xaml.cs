using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>Interaction logic for ChartsPane.xaml</summary>
    [ViewFor(typeof(ChartsPaneViewModel))]
    public partial class ChartsPane : UserControl
    {
        /// <summary>Initializes a new instance of the <see cref="ChartsPane"/> class.</summary>
        public ChartsPane()
        {
            // Builds the XAML-defined grid; the ViewFor attribute pairs this view with
            // ChartsPaneViewModel.
            this.InitializeComponent();
        }
    }
}

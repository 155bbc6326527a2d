using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Dialogs;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>Interaction logic for CurrentChart.xaml</summary>
    public partial class CurrentChart : UserControl
    {
        /// <summary>Initializes a new instance of the <see cref="CurrentChart"/> class.</summary>
        public CurrentChart()
        {
            // Builds the XAML-defined border; the view holds no logic of its own.
            this.InitializeComponent();
        }
    }
}

using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Interaction logic for SeriesBaseItemOptionsView.xaml
    /// </summary>
    public partial class SeriesBaseItemOptionsView : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SeriesBaseItemOptionsView"/> class.
        /// </summary>
        public SeriesBaseItemOptionsView()
        {
            // Loads the XAML content; this must run before any named element of the control is
            // used.
            InitializeComponent();
        }
    }
}

/*
 * Code-behind for a WPF window whose constructor only loads its XAML-defined content through
 * InitializeComponent.
 */
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Application.DebugViews.FdsChart
{
    /// <summary>
    /// Interaction logic for FdsChartDebugLogView.xaml
    /// </summary>
    public partial class FdsChartDebugLogView : Window
    {
        public FdsChartDebugLogView()
        {
            InitializeComponent();
        }
    }
}

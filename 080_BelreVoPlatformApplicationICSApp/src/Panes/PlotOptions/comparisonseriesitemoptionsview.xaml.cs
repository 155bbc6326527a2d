/*
 * Code-behind for the comparison series options view; its constructor only loads the control's
 * XAML layout.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// View for the comparison series
    /// </summary>
    public partial class ComparisonSeriesItemOptionsView : UserControl
    {
        public ComparisonSeriesItemOptionsView()
        {
            InitializeComponent();
        }
    }
}

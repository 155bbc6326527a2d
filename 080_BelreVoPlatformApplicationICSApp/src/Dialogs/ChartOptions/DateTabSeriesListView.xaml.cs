using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// Represents the list of series in a chart that is visible in the chart options 
    /// dialog's date tab.
    /// </summary>
    public partial class DateTabSeriesListView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML layout.
        /// </summary>
        public DateTabSeriesListView()
        {
            InitializeComponent();
        }
    }
}

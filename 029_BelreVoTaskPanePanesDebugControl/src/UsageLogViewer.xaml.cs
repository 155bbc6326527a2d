using System.Windows.Controls;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Debug.ViewModel;

namespace BelreVo.TaskPane.Panes.Debug.Controls
{
    /// <summary>
    /// Interaction logic for UsageLogViewer.xaml
    /// </summary>
    public partial class UsageLogViewer : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="UsageLogViewer"/> class.
        /// </summary>
        public UsageLogViewer()
        {
            InitializeComponent();            
        }

        /// <summary>
        /// Calling this method refreshes the data in this viewer.
        /// </summary>
        public void Refresh()
        {
            // Each call builds a new view model from a fresh snapshot of usage entries. The
            // constructor leaves DataContext unset, so nothing shows until this is called.
            this.DataContext = new UsageLogViewModel(TPLogger.GetUsageEntries());
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    using System.Windows.Controls;
    
    /// <summary>
    /// Interaction logic for ChartTabHeaderView.xaml
    /// </summary>
    public partial class ChartTabHeaderView : UserControl
    {
        /// <summary>
        /// Creates an instance of ChartTabHeaderView.
        /// </summary>
        public ChartTabHeaderView()
        {
            // The XAML defines no content, so this control renders empty unless content is
            // supplied from outside.
            InitializeComponent();
        }
    }
}

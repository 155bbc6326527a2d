using System.Diagnostics.CodeAnalysis;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Shell
{
    /// <summary>
    /// Interaction logic for ShellView.xaml
    /// </summary>
    public partial class ShellView : UserControl
    {
        public ShellView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Field named to match x:Name in the XAML; the attribute stops the analyzer from flagging
        /// it as unused.
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal ShellView _Shell;
    }
}

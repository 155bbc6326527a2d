/*
 * Code-behind for the shell user control, whose only logic is building its XAML-defined content
 * when constructed.
 */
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
            // Loads the markup-defined child elements; without it the control stays empty.
            InitializeComponent();
        }
    }
}

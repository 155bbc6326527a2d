/*
 * StackPanel code-behind whose toolbar items are declared in the paired XAML markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars
{
    public partial class SharedToolbarItems : StackPanel
    {
        public SharedToolbarItems()
        {
            // Builds the XAML-declared children, which don't exist before this call.
            InitializeComponent();
        }
    }
}

/*
 * Code-behind for a WPF user control whose content and styling come from its XAML; the constructor
 * only loads that markup.
 */
using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace BelreVo.TaskPane.Popout
{
    public partial class StyledWrapperControl : UserControl
    {
        public StyledWrapperControl()
        {
            InitializeComponent();
        }
    }
}

/*
 * Code-behind for the collapsible grid splitter demo page, which only loads its XAML.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.ApplicationInterface;

namespace HDA.Demos
{
    public partial class CollapsibleGridSplitterDemo : Page
    {
        public CollapsibleGridSplitterDemo()
        {
            InitializeComponent();
        }
    }
}

/*
 * Code-behind for a user control whose only work is loading its XAML-defined content in the
 * constructor.
 */
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Interaction logic for ReferencesUsed.xaml
    /// </summary>
    public partial class ReferencesUsed : UserControl
    {
        public ReferencesUsed()
        {
            InitializeComponent();
        }
    }
}

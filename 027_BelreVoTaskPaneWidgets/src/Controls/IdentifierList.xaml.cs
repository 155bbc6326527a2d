/*
 * Code-behind for a hostable control that wraps an IdentifiersListControl. It exposes that control
 * directly and its DataContext as a typed view model, and hands it to the inherited Container on
 * Show.
 */
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Insert.Controls;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Widgets.Controls
{
    /// <summary>
    /// Interaction logic for IdentifierList.xaml
    /// </summary>
    public partial class IdentifierList : ControlContainerHostableControl
    {
        public IdentifierList()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Gives callers the concrete inner control, not just its view model.
        /// </summary>
        internal IdentifiersListControl Control
        {
            get { return baseIdentifiersList; }
        }

        internal IdentifierListViewModel ViewModel
        {
            // The "as" cast returns null for a missing or differently typed DataContext.
            get { return baseIdentifiersList.DataContext as IdentifierListViewModel; }
            set { baseIdentifiersList.DataContext = value; }
        }

        internal void Show()
        {
            Container.Host(HostType, this.baseIdentifiersList);
        }
    }
}

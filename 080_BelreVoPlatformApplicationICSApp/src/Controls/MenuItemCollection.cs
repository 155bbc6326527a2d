/*
 * An observable list of WPF menu items, so bound views see each item as it is added or removed.
 */
using System.Collections.ObjectModel;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    public class MenuItemCollection : ObservableCollection<MenuItem>
    {
        #region Constructors
        public MenuItemCollection() { }
        #endregion
    }
}

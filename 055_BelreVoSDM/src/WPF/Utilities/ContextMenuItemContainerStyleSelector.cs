/*
 * Chooses the container style for each context menu item: a ContextMenuSeperator item gets
 * SeperatorItemContainerStyle, and any other item gets NormalItemContainerStyle.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;

namespace BelreVo.SDM.WPF.Utilities
{
    public class ContextMenuItemContainerStyleSelector : StyleSelector
    {
        public Style NormalItemContainerStyle
        {
            get;
            set;
        }

        public Style SeperatorItemContainerStyle
        {
            get;
            set;
        }

        /// <summary>
        /// If the chosen property was never set, this returns null.
        /// </summary>
        public override Style SelectStyle(object item, DependencyObject container)
        {
            return item is ContextMenuSeperator ? SeperatorItemContainerStyle : NormalItemContainerStyle;
        }
    }
}

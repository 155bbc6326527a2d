/*
 * Picks the container style for each list item: a ReferenceViewModel named CreateButton gets
 * CreateReferenceStyle, and every other item gets ReferenceItemStyle.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    public class ReferenceSelectorContainerStyleSelector : StyleSelector
    {
        public override Style SelectStyle(object item, DependencyObject container)
        {
            var itemsControl = ItemsControl.ItemsControlFromItemContainer(container);

            string resourceKey;
            if (item is ReferenceViewModel && ((ReferenceViewModel)item).Name == "CreateButton")
            {
                resourceKey = "CreateReferenceStyle";
            }
            else
            {
                resourceKey = "ReferenceItemStyle";
            }

            // The lookup starts at the owning ItemsControl, so either style can live in its
            // resources or an ancestor's; FindResource throws if the key is missing.
            return (Style)itemsControl.FindResource(resourceKey);
        }
    }
}

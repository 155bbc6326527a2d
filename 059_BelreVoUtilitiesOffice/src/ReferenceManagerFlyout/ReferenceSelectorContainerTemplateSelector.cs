/*
 * Gives each ReferenceViewModel item the template in ReferenceItemTemplate and any other item
 * null, which leaves the choice to WPF's default template lookup.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    public class ReferenceSelectorContainerTemplateSelector : DataTemplateSelector
    {
        public DataTemplate ReferenceItemTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (!(item is ReferenceViewModel))
            {
                return null;
            }

            return ReferenceItemTemplate;
        }
    }
}

/*
 * Picks a data template by item type: string items get StringTemplate, while anything else, null
 * included, gets ObjectTemplate.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Presentation
{
    internal class ConfirmationDialogDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate StringTemplate { get; set; }

        public DataTemplate ObjectTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (item is string)
            {
                return StringTemplate;
            }
            return ObjectTemplate;
        }
    }
}

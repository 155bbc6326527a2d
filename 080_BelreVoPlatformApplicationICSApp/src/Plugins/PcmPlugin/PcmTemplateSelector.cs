using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    /// <summary>
    /// Picks the row template by the concrete PcmData type.
    /// </summary>
    public class PcmTemplateSelector : DataTemplateSelector
    {
        public DataTemplate AbsSingleTemplate { get; set; }

        /// <summary>
        /// gets/sets the template to use when the main data (PcmData) of the
        /// Relative data entry is AbsoluteMultipleData.
        /// </summary>
        public DataTemplate AbsMultipleTemplate { get; set; }

        /// <summary>
        /// gets/sets the template to use when the main data (PcmData) of the
        /// Relative data entry is IndRelData.
        /// </summary>
        public DataTemplate IndRelTemplate { get; set; }

        /// <summary>
        /// Selects a Data Template for a given item and container based on
        /// the template for that item.
        /// </summary>
        /// <param name="item">The item to create a template for.</param>
        /// <param name="container">The parent container of the item.</param>
        /// <returns>The appropriate Data Template for the given item/container. Null if
        ///          the container is not a FrameworkElement/item is otherwise unrecognized.</returns>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Non-element containers get no template.
            if (!(container is FrameworkElement))
                return null;

            // The order of these checks matters only if one data type derives from another; the
            // first match wins.
            if (item is AbsoluteSingleData)
            {
                return AbsSingleTemplate;
            }

            if (item is AbsoluteMultipleData)
            {
                return AbsMultipleTemplate;
            }

            if (item is IndRelData)
            {
                return IndRelTemplate;
            }

            // Unknown item types get no template, so WPF falls back to its default display.
            return null;
        }
    }
}

using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    /// <summary>
    /// Picks the entry template for single security data in point or range form.
    /// </summary>
    public class PointRangeSelector : DataTemplateSelector
    {
        public DataTemplate AbsSinglePointEntry { get; set; }

        public DataTemplate AbsSingleRangeEntry { get; set; }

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

            if (item is AbsoluteSinglePointData)
            {
                return AbsSinglePointEntry;
            }

            if (item is AbsoluteSingleRangeData)
            {
                return AbsSingleRangeEntry;
            }

            // Any other item, null included, gets no template.
            return null;
        }
    }
}

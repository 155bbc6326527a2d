/*
 * Chooses the tree template for each node of the property library tree in a WPF view. Series
 * category nodes get SeriesCategoryTemplate, other chart category nodes get
 * NonSeriesCategoryTemplate, and any other item, including null, throws.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.PropertyLibrary;

namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog
{
    public class PropertyTreeTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Both template properties are expected to be set from markup; if one is left unset,
        /// SelectTemplate returns null for that kind of node.
        /// </summary>
        public DataTemplate NonSeriesCategoryTemplate
        {
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            get;
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            set;
        }

        public DataTemplate SeriesCategoryTemplate
        {
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            get;
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            set;
        }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Tested before ChartCategoryVM, so an item matching both types gets the series
            // template.
            if (item is SeriesCategoryVM)
            {
                return SeriesCategoryTemplate;
            }
            else if (item is ChartCategoryVM)
            {
                return NonSeriesCategoryTemplate;
            }
            else
            {
                // A null item fails both type tests and ends here too.
                throw new ArgumentException("Tried to use an invalid item with the property library template selector");
            }

        }
    }
}

/*
 * Chooses templates for the series property tree in a WPF view. Property leaves wrapped as
 * SelfOrganizingItem of FdsChartPropertyVM get SeriesPropertyTemplate, string-keyed categories of
 * those properties get SeriesPropertyCategoryTemplate, and anything else throws.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.PropertyLibrary;

namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog
{
    public class SeriesPropertyTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Both templates are expected to come from markup; one left unset makes SelectTemplate
        /// return null for its kind of node.
        /// </summary>
        public DataTemplate SeriesPropertyTemplate
        {
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            get;
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            set;
        }

        public DataTemplate SeriesPropertyCategoryTemplate
        {
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            get;
            [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode", Justification = "Called from WPF with reflection")]
            set;
        }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // The type tests include the generic arguments, so an item wrapping a different type,
            // or a category keyed by something other than String, falls through to the exception.
            if (item is SelfOrganizingItem<FdsChartPropertyVM>)
            {
                return SeriesPropertyTemplate;
            }
            else if (item is SelfOrganizingCategory<String, FdsChartPropertyVM>)
            {
                return SeriesPropertyCategoryTemplate;
            }
            else
            {
                // A null item also ends here, since it matches neither type test.
                throw new ArgumentException("Tried to use an invalid item with the series property template selector");
            }

        }
    }
}

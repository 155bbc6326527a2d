/*
 * Binding helpers for the series browser XAML. One converter shows an element only for a positive
 * count, and two selectors pick a style or template depending on whether a node is a SeriesItem or
 * a SeriesSubmenu. Two multi-value converters decide whether a submenu starts expanded and whether
 * a menu node is visible. The visibility converter reuses SeriesHierarchy.ShouldShowItem, so the
 * tree follows the same whitelist and frequency rules as search. All converters here are one-way,
 * and ConvertBack throws.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;

namespace BelreVo.Platform.Application.ICS.Application.SeriesBrowser
{
    [ValueConversion(typeof(int), typeof(Visibility))]
    public class SearchResultsVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The value must be a boxed int, or the cast throws; 0 and negative counts collapse
            // the element.
            return (int) value > 0 ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException("Cannot logically convert from visiblity to bool.");
        }
    }

    public class SeriesMenuItemStyleSelector : StyleSelector
    {
        #region Fields

        public Style SubmenuStyle { get; set; }
        public Style SeriesItemStyle { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Any item other than a SeriesItem or SeriesSubmenu throws, so the tree must hold only
        /// these two node types.
        /// </summary>
        public override Style SelectStyle(Object item, DependencyObject container)
        {
            if (item is SeriesItem)
                return SeriesItemStyle;
            if (item is SeriesSubmenu)
                return SubmenuStyle;
            throw new ArgumentException("passed an invalid object to the templat");
        }

        #endregion
    }

    public class SeriesMenuItemTemplateSelector : DataTemplateSelector
    {
        #region Fields

        public HierarchicalDataTemplate SubmenuTemplate { get; set; }
        public DataTemplate MenuItemTemplate { get; set; }

        #endregion

        #region Methods

        public override DataTemplate SelectTemplate(Object item, DependencyObject container)
        {
            if (item is SeriesItem)
                return MenuItemTemplate;
            if (item is SeriesSubmenu)
                return SubmenuTemplate;
            throw new ArgumentException("Passed an invalid object to the template selector");
        }

        #endregion
    }

    public class ExpandSeriesSubmenMultiConverter : IMultiValueConverter
    {
        /// <summary>
        /// Expects values in the order submenu, subset. If either is missing or of another type,
        /// the submenu is not expanded; otherwise it is expanded only when the subset lists its
        /// unique identifier.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var submenu = values[0] as SeriesSubmenu;
            var subset = values[1] as SeriesSubset;
            if (subset == null || submenu == null)
                return false;
            return subset.ExpandedSeriesMenus.Contains(submenu.GetUniqueIdentifer());
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    public class FilterSeriesMultiConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Expects values in the order node, subset, frequency.
            var node = values[0] as SeriesMenuNode;
            var subset = values[1] as SeriesSubset;
            var frequency = values[2] as FrequencySetting;
            // A missing subset falls back to the empty subset's ids, which ShouldShowItem treats
            // as allowing every series id.
            var seriesIds = subset == null ? SeriesSubset.Empty.SeriesIds : subset.SeriesIds;
            return SeriesHierarchy.ShouldShowItem(node, seriesIds, frequency) ? Visibility.Visible : Visibility.Collapsed;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}

/*
 * Picks the WPF DataTemplate for a title colour option view model by its concrete type: specific
 * colour, follow styleset or follow series. The three templates are settable properties, so they
 * can be assigned from XAML.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog
{
    public class ColorOptionTemplateSelector : DataTemplateSelector
    {
        public DataTemplate SpecificColorTemplate { get; set; }
        public DataTemplate FollowStylesetTemplate { get; set; }
        public DataTemplate FollowSeriesTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // A null item or any object that is not one of the three handled view models falls
            // through to the ArgumentException below.
            var colorOption = item as TitleColorOptionViewModel;
            if (colorOption is SpecificColorOptionViewModel)
            {
                return SpecificColorTemplate;
            }
            else if (colorOption is FollowStylsetOptionViewModel)
            {
                return FollowStylesetTemplate;
            }
            else if (colorOption is FollowSeriesColorOptionViewModel)
            {
                return FollowSeriesTemplate;
            }

            throw new ArgumentException("Passed an invalid object to the template selector");
        }
    }
}

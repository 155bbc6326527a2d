/*
 * Picks the data template for a spread mode's settings area by the view model's runtime type. The
 * against-series and base-curve modes get their own templates, and the three modes without
 * settings share the empty template.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class SpreadModeTemplateSelector : DataTemplateSelector
    {
        #region Private Types

        #endregion

        #region Private Data Members

        #endregion

        #region Public Interface

        public DataTemplate AgainstSeriesTemplate { get; set; }
        public DataTemplate BaseCurveTemplate { get; set; }
        public DataTemplate EmptyTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (item == null)
            {
                return null;
            }

            if (item is AgainstSeriesViewModel)
            {
                return AgainstSeriesTemplate;
            }

            if (item is BaseCurveViewModel)
            {
                return BaseCurveTemplate;
            }
            
            if (item is SequentialSpreadViewModel ||
                item is SpreadFromEarliestViewModel ||
                item is SpreadFromLatestViewModel)
            {
                return EmptyTemplate;
            }

            // Any other type throws, including a spread mode view model that is not listed above,
            // so each new mode needs a branch here.
            throw new ArgumentException("Passed an invalid object to the template selector");
        }
        #endregion

        #region Constructors
        #endregion

        #region Private Methods
        #endregion
    }
}

using System;
using System.Globalization;
using System.Windows;
using System.Windows.Media.Effects;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace BelreVo.Platform.Presentation.Converters
{
    /// <summary>
    /// Hides a parent element in a header when it would overlap a child centred in that header.
    /// Values are child width, parent width, header actual width and header margin, in that order.
    /// </summary>
    class OverlappingElementsWidthsToVisibilityMultiConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter,
            CultureInfo culture)
        {
    
            double? widthChild = values[0] as Double?;
            double? widthParent = values[1] as Double?;
            double? actualHeadWidth = values[2] as Double?;
            Thickness? marginHead = values[3] as Thickness?;

            // Any missing or non-matching value leaves the parent visible.
            if (widthChild != null && widthParent != null && actualHeadWidth != null && marginHead != null)
            {
                // center child within the head.  Create a 1-pixel-height box of appropriate width to test for intersection
                var headerChildRect = new Rect(new Point((actualHeadWidth.Value / 2) - (widthChild.Value / 2), 0), new Size(widthChild.Value, 1.0));
                // create a 1-pixel-height box positioned at the parent's place within the head
                var headerParentRect = new Rect(new Point(actualHeadWidth.Value - marginHead.Value.Right - widthParent.Value, 0), new System.Windows.Size(actualHeadWidth.Value, 1.0));

                // intersect them, and hide parent if they overlap
                if (Rect.Intersect(headerChildRect, headerParentRect) != Rect.Empty) return Visibility.Hidden; 
            }
            // show the parent if any value is missing or if they don't overlap
            return Visibility.Visible;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter,
            CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}

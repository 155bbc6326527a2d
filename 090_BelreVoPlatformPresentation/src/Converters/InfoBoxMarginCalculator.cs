using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media.Effects;

namespace BelreVo.Platform.Presentation.Converters
{
    /// <summary>
    /// Calculates the Margin property for a arrowed information box, changing it depending
    /// on the arrow orientation and the presence of a Drop Shadow Effect.
    /// </summary>
    class InfoBoxMarginCalculator : IMultiValueConverter
    {
        /// <summary>
        /// Create the new margin values.
        /// </summary>
        /// <param name="values"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // Expects the placement in slot 0 and the effect in slot 1; a missing or wrong-typed
            // value in either slot throws here.
            var placement = (PlacementMode)values[0];
            var effect = (Effect) values[1];
            var dropShadowEffect = effect as DropShadowEffect;
            
            // Without a drop shadow there is nothing to pad for, so the binding keeps its current
            // margin instead.
            if(dropShadowEffect!=null)
            {
                return Convert(placement, dropShadowEffect);
            }

            return Binding.DoNothing;
        }

        /// <summary>
        /// A helper function that determines how the margin should be calculated for
        /// a given InfoBox PlacementMode and a given drop shadow effect.
        /// </summary>
        /// <param name="placementMode"></param>
        /// <param name="dropShadowEffect"></param>
        /// <returns></returns>
        public Thickness Convert(PlacementMode placementMode, DropShadowEffect dropShadowEffect)
        {
            // The side facing the arrow gets 0.01 rather than BlurRadius so the box sits against
            // the arrow; every other side is padded by BlurRadius so the shadow is not clipped.
            // With BlurRadius 8 and Top placement the margin is 8,8,8,0.01.
            switch (placementMode)
            {
                case PlacementMode.Top:
                    //Push the tooltip 'above' the arrow to hide the area where the arrow
                    //joins the tooltip window and provide room for the drop shadow.
                    return new Thickness(dropShadowEffect.BlurRadius, dropShadowEffect.BlurRadius, dropShadowEffect.BlurRadius, 0.01);
                case PlacementMode.Bottom:
                    //Push the tooltip 'below' the arrow to hide the area where the arrow
                    //joins the tooltip window and provide room for the drop shadow.
                    return new Thickness(dropShadowEffect.BlurRadius, 0.01, dropShadowEffect.BlurRadius, dropShadowEffect.BlurRadius);
                case PlacementMode.Left:
                    //Push the tooltip 'left' by the arrow so the arrow isn't over the tooltip
                    //provide room at the margins for the drop shadow.
                    return new Thickness(dropShadowEffect.BlurRadius, dropShadowEffect.BlurRadius, 0.01, dropShadowEffect.BlurRadius);    
                case PlacementMode.Right:
                    //Push the tooltip 'Right' of the arrow so the arrow isn't over the tooltip
                    //provide room at the margins for the drop shadow.
                    return new Thickness(0.01, dropShadowEffect.BlurRadius, dropShadowEffect.BlurRadius, dropShadowEffect.BlurRadius);    
                // Placements other than the four sides pad all edges equally by BlurRadius.
                default :
                    //do nothing when not applicable 
                    return new Thickness(dropShadowEffect.BlurRadius);    
            }
        }

        /// <summary>
        /// One-way only; binding back throws.
        /// </summary>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}

/*
 * Content control whose only addition is pointing the default style key at its own type, so its
 * theme style applies.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Presentation
{
    public class FontOptionsContainer : ContentControl
    {
        static FontOptionsContainer()
        {
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(FontOptionsContainer), new FrameworkPropertyMetadata(typeof(FontOptionsContainer)));
        }
    }
}

/*
 * A toggle button that stores an image and an integer size, which defaults to 16, as dependency
 * properties. Templates and bindings can then read them. The class adds no drawing or behaviour of
 * its own.
 */
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class IconToggleButton : ToggleButton
    {
        public static readonly DependencyProperty IconProperty = DependencyProperty.Register(
            "Icon", typeof (ImageSource), typeof (IconToggleButton), new PropertyMetadata(default(ImageSource)));

        public static readonly DependencyProperty IconSizeProperty = DependencyProperty.Register(
            "IconSize", typeof (int), typeof (IconToggleButton), new PropertyMetadata(16));

        public ImageSource Icon
        {
            // Reads the value with as, so an unset Icon comes back as null rather than throwing.
            get { return GetValue(IconProperty) as ImageSource; }
            set { SetValue(IconProperty, value); }
        }

        public int IconSize
        {
            get { return (int) GetValue(IconSizeProperty); }
            set { SetValue(IconSizeProperty, value); }
        }

        public IconToggleButton()
        {
        }
    }
}

/*
 * A button that carries an icon, an icon size and a background brush as bindable values for its
 * template; the class reads none of them. IconSize defaults to 16, and BackgroundColor defaults to
 * a transparent SolidColorBrush. That default brush is created once, at registration, so every
 * IconButton that leaves it unset shares the same instance.
 */
using System.Windows;
using System.Windows.Media;

namespace BelreVo.SDM.WPF.Controls.General
{
    /// <summary>
    /// Button with icon like Down arrow
    /// </summary>
    public class IconButton : System.Windows.Controls.Button
    {
        public static readonly DependencyProperty IconProperty =
            DependencyProperty.Register("Icon", typeof(ImageSource), typeof(IconButton), new PropertyMetadata(default(ImageSource)));

        public ImageSource Icon
        {
            get { return GetValue(IconProperty) as ImageSource; }
            set { SetValue(IconProperty, value); }
        }

        public static readonly DependencyProperty IconSizeProperty =
            DependencyProperty.Register("IconSize", typeof(int), typeof(IconButton), new PropertyMetadata(16));

        public int IconSize
        {
            get { return (int)GetValue(IconSizeProperty); }
            set { SetValue(IconSizeProperty, value); }
        }

        public static readonly DependencyProperty BackgroundColorProperty =
            DependencyProperty.Register("BackgroundColor", typeof(Brush), typeof(IconButton)
                , new PropertyMetadata(new SolidColorBrush(Colors.Transparent)));

        public Brush BackgroundColor
        {
            get { return (Brush)GetValue(BackgroundColorProperty); }
            set { SetValue(BackgroundColorProperty, value); }
        }
    }
}

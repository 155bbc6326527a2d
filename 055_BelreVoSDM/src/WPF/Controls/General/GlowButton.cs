/*
 * A button that carries an icon, an overlay brush and a glow colour as bindable values for its
 * style or template, and reads none of them itself. Icon and OverlayBrush default to null.
 * GlowColor defaults to default(Color), with all four channels zero, which is fully transparent,
 * so a glow drawn from an unset colour is invisible.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using Color = System.Windows.Media.Color;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class GlowButton : System.Windows.Controls.Button
    {
        public static readonly DependencyProperty IconProperty =
            DependencyProperty.Register("Icon", typeof(BitmapImage), typeof(GlowButton), new PropertyMetadata(default(BitmapImage)));

        public BitmapImage Icon
        {
            get { return (BitmapImage)GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }

        public static readonly DependencyProperty OverlayBrushProperty =
            DependencyProperty.Register("OverlayBrush", typeof(Brush), typeof(GlowButton), new PropertyMetadata(default(Brush)));

        public Brush OverlayBrush
        {
            get { return (Brush)GetValue(OverlayBrushProperty); }
            set { SetValue(OverlayBrushProperty, value); }
        }

        public static readonly DependencyProperty GlowColorProperty =
            DependencyProperty.Register("GlowColor", typeof(Color), typeof(GlowButton), new PropertyMetadata(default(Color)));

        public Color GlowColor
        {
            get { return (Color)GetValue(GlowColorProperty); }
            set { SetValue(GlowColorProperty, value); }
        }
    }
}

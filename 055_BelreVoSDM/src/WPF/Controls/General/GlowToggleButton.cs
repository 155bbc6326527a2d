/*
 * A toggle button that carries bindable presentation values for its style or template: an icon, an
 * overlay brush, a glow colour and a separate overlay brush for the selected state. The class
 * reads none of them and keeps ToggleButton's checking behaviour as it is. Icon and both brushes
 * default to null. GlowColor defaults to default(Color), with all four channels zero, which is
 * fully transparent. An unset SelectedOverlayBrush stays null even when OverlayBrush is set,
 * because nothing here falls back from one to the other.
 */
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using Color = System.Windows.Media.Color;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class GlowToggleButton : ToggleButton
    {
        public static readonly DependencyProperty IconProperty =
            DependencyProperty.Register("Icon", typeof(BitmapImage), typeof(GlowToggleButton), new PropertyMetadata(default(BitmapImage)));

        public BitmapImage Icon
        {
            get { return (BitmapImage)GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }

        public static readonly DependencyProperty OverlayBrushProperty =
            DependencyProperty.Register("OverlayBrush", typeof(Brush), typeof(GlowToggleButton), new PropertyMetadata(default(Brush)));

        public Brush OverlayBrush
        {
            get { return (Brush)GetValue(OverlayBrushProperty); }
            set { SetValue(OverlayBrushProperty, value); }
        }

        public static readonly DependencyProperty GlowColorProperty =
            DependencyProperty.Register("GlowColor", typeof(Color), typeof(GlowToggleButton), new PropertyMetadata(default(Color)));

        public Color GlowColor
        {
            get { return (Color)GetValue(GlowColorProperty); }
            set { SetValue(GlowColorProperty, value); }
        }

        public static readonly DependencyProperty SelectedOverlayBrushProperty =
            DependencyProperty.Register("SelectedOverlayBrush", typeof(Brush), typeof(GlowToggleButton), new PropertyMetadata(default(Brush)));

        public Brush SelectedOverlayBrush
        {
            get { return (Brush)GetValue(SelectedOverlayBrushProperty); }
            set { SetValue(SelectedOverlayBrushProperty, value); }
        }
    }
}

/*
 * Extends ButtonMenu with an icon, an overlay brush and a glow color for its template to bind to.
 * Expansion behaviour comes unchanged from ButtonMenu.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace BelreVo.SDM.WPF.Controls.General;

public class GlowButtonMenu : ButtonMenu
{
	/// <summary>
	/// Only BitmapImage values are accepted. Other ImageSource kinds fail the property's type
	/// check.
	/// </summary>
	public static readonly DependencyProperty IconProperty = DependencyProperty.Register("Icon", typeof(BitmapImage), typeof(GlowButtonMenu), new PropertyMetadata(null));

	public static readonly DependencyProperty OverlayBrushProperty = DependencyProperty.Register("OverlayBrush", typeof(Brush), typeof(GlowButtonMenu), new PropertyMetadata(null));

	/// <summary>
	/// The default is default(Color), whose alpha is zero, so no glow is visible until a color is
	/// set.
	/// </summary>
	public static readonly DependencyProperty GlowColorProperty = DependencyProperty.Register("GlowColor", typeof(Color), typeof(GlowButtonMenu), new PropertyMetadata(default(Color)));

	public BitmapImage Icon
	{
		get
		{
			return (BitmapImage)GetValue(IconProperty);
		}
		set
		{
			SetValue(IconProperty, value);
		}
	}

	public Brush OverlayBrush
	{
		get
		{
			return (Brush)GetValue(OverlayBrushProperty);
		}
		set
		{
			SetValue(OverlayBrushProperty, value);
		}
	}

	public Color GlowColor
	{
		get
		{
			return (Color)GetValue(GlowColorProperty);
		}
		set
		{
			SetValue(GlowColorProperty, value);
		}
	}
}

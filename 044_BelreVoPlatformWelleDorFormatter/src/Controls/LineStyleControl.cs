/*
 * A templated control that exposes a line color, an integer line style and an integer line width
 * as dependency properties for its template to bind to. Only the style binds two-way by default.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.Platform.WelleDor.Formatter.Controls
{
	public class LineStyleControl : Control
	{
		static LineStyleControl()
		{
			// Default color is opaque RGB 0, 174, 239, the same default LineWidthControl uses.
			LineColorProperty = DependencyProperty.Register("LineColor",
				typeof(Color), typeof(LineStyleControl),
				new PropertyMetadata(Color.FromRgb(0, 174, 239))
			);

			// A style picked in the template flows back to a bound source by default;
			// LineOptionsControl copies this default of 0.
			LineStyleProperty = DependencyProperty.Register("LineStyle",
				typeof(Int32),
				typeof(LineStyleControl),
				new FrameworkPropertyMetadata(0)
				{
					BindsTwoWayByDefault = true
				}
			);

			// Here the width only triggers a re-render and binds one-way by default, unlike
			// LineWidthControl, where it binds two-way.
			LineWidthProperty = DependencyProperty.Register("LineWidth",
				typeof(Int32),
				typeof(LineStyleControl),
				new FrameworkPropertyMetadata(1)
				{
					AffectsRender = true
				}
			);

			// The template comes from the style keyed on this type, and the control itself never
			// takes focus or a tab stop.
			DefaultStyleKeyProperty.OverrideMetadata(typeof(LineStyleControl),
				new FrameworkPropertyMetadata(typeof(LineStyleControl))
			);
			IsTabStopProperty.OverrideMetadata(typeof(LineStyleControl),
				new FrameworkPropertyMetadata(false)
			);
			FocusableProperty.OverrideMetadata(typeof(LineStyleControl),
				new FrameworkPropertyMetadata(false)
			);
		}

		public static readonly DependencyProperty LineColorProperty;
		public Color LineColor
		{
			get => (Color)GetValue(LineColorProperty);
			set => SetValue(LineColorProperty, value);
		}

		public static readonly DependencyProperty LineStyleProperty;
		public Int32 LineStyle
		{
			get => (Int32)GetValue(LineStyleProperty);
			set => SetValue(LineStyleProperty, value);
		}

		public static readonly DependencyProperty LineWidthProperty;
		public Int32 LineWidth
		{
			get => (Int32)GetValue(LineWidthProperty);
			set => SetValue(LineWidthProperty, value);
		}
	}
}

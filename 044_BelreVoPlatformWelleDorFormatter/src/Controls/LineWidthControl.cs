/*
 * A templated control that exposes a line color and an integer line width as dependency properties
 * for its template, with the width bound two-way by default.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.Platform.WelleDor.Formatter.Controls
{
	public class LineWidthControl : Control
	{
		static LineWidthControl()
		{
			// Opaque RGB 0, 174, 239, matching LineStyleControl's default color.
			LineColorProperty = DependencyProperty.Register("LineColor",
				typeof(Color),
				typeof(LineWidthControl),
				new FrameworkPropertyMetadata(Color.FromRgb(0, 174, 239))
			);
			// The default width of 1 is also the default that LineOptionsControl copies, and
			// two-way binding carries a width chosen in the template back to the source.
			LineWidthProperty = DependencyProperty.Register("LineWidth",
				typeof(Int32),
				typeof(LineWidthControl),
				new FrameworkPropertyMetadata(1)
				{
					BindsTwoWayByDefault = true
				}
			);
			// The template comes from the style keyed on this type, and the control itself is
			// never a tab stop or focusable.
			DefaultStyleKeyProperty.OverrideMetadata(typeof(LineWidthControl),
				new FrameworkPropertyMetadata(typeof(LineWidthControl))
			);
			IsTabStopProperty.OverrideMetadata(typeof(LineWidthControl),
				new FrameworkPropertyMetadata(false)
			);
			FocusableProperty.OverrideMetadata(typeof(LineWidthControl),
				new FrameworkPropertyMetadata(false)
			);
		}

		public static readonly DependencyProperty LineColorProperty;
		public Color LineColor
		{
			get => (Color)GetValue(LineColorProperty);
			set => SetValue(LineColorProperty, value);
		}

		public static readonly DependencyProperty LineWidthProperty;
		public Int32 LineWidth
		{
			get => (Int32)GetValue(LineWidthProperty);
			set => SetValue(LineWidthProperty, value);
		}
	}
}

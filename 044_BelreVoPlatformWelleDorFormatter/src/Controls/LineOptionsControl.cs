/*
 * A templated control that groups one line's color, style and width and exposes them as dependency
 * properties for its template and callers to bind. Its defaults are copied from the matching
 * properties of ChartColorPicker, LineStyleControl and LineWidthControl, so an unset value here
 * starts out the same as in those controls. The static constructor registers every property and
 * fills the static fields that the accessors below read.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.Platform.WelleDor.Formatter.Controls
{
	public class LineOptionsControl : Control
	{
		static LineOptionsControl()
		{
			// The default is read from ChartColorPicker's registration once, when this type is
			// initialized, so both controls start with the same automatic color.
			AutomaticColorProperty = DependencyProperty.Register("AutomaticColor",
				typeof(Color),
				typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(ChartColorPicker.AutomaticColorProperty.DefaultMetadata.DefaultValue)
			);

			ColorPaletteProperty = DependencyProperty.Register("ColorPalette",
				typeof(IEnumerable<ChartColorData>),
				typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(ChartColorPicker.ColorPaletteProperty.DefaultMetadata.DefaultValue)
			);

			// ColorData, LineStyle and LineWidth bind two-way by default, so a plain binding on
			// them carries a choice made inside the template back to its source.
			ColorDataProperty = DependencyProperty.Register("ColorData",
				typeof(ChartColorData),
				typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(ChartColorPicker.ColorDataProperty.DefaultMetadata.DefaultValue)
				{
					BindsTwoWayByDefault = true
				}
			);

			// Copies LineStyleControl's default of 0 for the line style.
			LineStyleProperty = DependencyProperty.Register("LineStyle",
				typeof(Int32),
				typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(LineStyleControl.LineStyleProperty.DefaultMetadata.DefaultValue)
				{
					BindsTwoWayByDefault = true
				}
			);

			// Copies LineWidthControl's default of 1, not LineStyleControl's, whose LineWidth
			// binds only one-way by default.
			LineWidthProperty = DependencyProperty.Register("LineWidth",
				typeof(Int32),
				typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(LineWidthControl.LineWidthProperty.DefaultMetadata.DefaultValue)
				{
					BindsTwoWayByDefault = true
				}
			);

			// Plain PropertyMetadata, so changing Orientation sets no measure or arrange flags on
			// this control.
			OrientationProperty = DependencyProperty.Register("Orientation",
				typeof(Orientation),
				typeof(LineOptionsControl),
				new PropertyMetadata(Orientation.Vertical)
			);

			// Showing or hiding the header changes the control's size, so this property re-runs
			// measure and arrange.
			HeaderVisibilityProperty = DependencyProperty.Register("HeaderVisibility",
				typeof(Visibility),
				typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(Visibility.Visible)
				{
					AffectsMeasure = true
					, AffectsArrange = true
				}
			);

			// Whether the automatic color may be chosen defaults to ChartColorPicker's setting.
			AllowAutomaticColorProperty = DependencyProperty.Register("AllowAutomaticColor", typeof(Boolean), typeof(LineOptionsControl), new PropertyMetadata(ChartColorPicker.AllowAutomaticColorProperty.DefaultMetadata.DefaultValue));

			// Makes WPF look up the theme style keyed on LineOptionsControl for the template
			// instead of the one for Control.
			DefaultStyleKeyProperty.OverrideMetadata(typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(typeof(LineOptionsControl))
			);
			// The wrapper is neither a tab stop nor focusable, so keyboard focus passes to
			// focusable elements inside its template.
			IsTabStopProperty.OverrideMetadata(typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(false)
			);
			FocusableProperty.OverrideMetadata(typeof(LineOptionsControl),
				new FrameworkPropertyMetadata(false)
			);
		}

		public LineOptionsControl()
		{
			Loaded += this.LineOptionsControl_Loaded;
		}
		private void LineOptionsControl_Loaded(Object sender, RoutedEventArgs e)
		{
		}

		#region Dependency Properties
		/// <summary>
		/// Assigned only in the static constructor above, which the runtime runs before any
		/// instance or accessor can use the field.
		/// </summary>
		public static readonly DependencyProperty AutomaticColorProperty;
		public Color AutomaticColor
		{
			get => (Color)GetValue(AutomaticColorProperty);
			set => SetValue(AutomaticColorProperty, value);
		}

		public static readonly DependencyProperty ColorPaletteProperty;
		public IEnumerable<ChartColorData> ColorPalette
		{
			get => (IEnumerable<ChartColorData>)GetValue(ColorPaletteProperty);
			set => SetValue(ColorPaletteProperty, value);
		}

		public static readonly DependencyProperty ColorDataProperty;
		public ChartColorData ColorData
		{
			get => (ChartColorData)GetValue(ColorDataProperty);
			set => SetValue(ColorDataProperty, value);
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

		public static readonly DependencyProperty OrientationProperty;
		public Orientation Orientation
		{
			get => (Orientation)GetValue(OrientationProperty);
			set => SetValue(OrientationProperty, value);
		}

		public static readonly DependencyProperty HeaderVisibilityProperty;
		public Visibility HeaderVisibility
		{
			get => (Visibility)GetValue(HeaderVisibilityProperty);
			set => SetValue(HeaderVisibilityProperty, value);
		}

		public static readonly DependencyProperty AllowAutomaticColorProperty;
		public Boolean AllowAutomaticColor
		{
			get => (Boolean)GetValue(AllowAutomaticColorProperty);
			set => SetValue(AllowAutomaticColorProperty, value);
		}
		#endregion
	}
}

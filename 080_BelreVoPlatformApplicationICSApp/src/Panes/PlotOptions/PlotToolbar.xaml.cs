namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
	using System.Windows;
	using System.Windows.Controls;

	/// <summary>
	/// A <see cref="UserControl"/> which represents a toolbar for the plot options pane
	/// </summary>
	public partial class PlotToolbar : UserControl
	{
		/// <summary>
		/// Identifies the <see cref="PlotModeDisplay"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotModeDisplayProperty =
			DependencyProperty.Register("PlotModeDisplay", typeof(object), typeof(PlotToolbar));

		/// <summary>
		/// Identifies the <see cref="PlotModeDisplayTemplate"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotModeDisplayTemplateProperty =
			DependencyProperty.Register("PlotModeDisplayTemplate", typeof(DataTemplate), typeof(PlotToolbar));

		/// <summary>
		/// Identifies the <see cref="PlotModeDisplayTemplateSelector"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotModeDisplayTemplateSelectorProperty =
			DependencyProperty.Register("PlotModeDisplayTemplateSelector", typeof(DataTemplateSelector), typeof(PlotToolbar));

		/// <summary>
		/// Identifies the <see cref="PlotModeDisplayStringFormat"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotModeDisplayStringFormatProperty =
			DependencyProperty.Register("PlotModeDisplayStringFormat", typeof(string), typeof(PlotToolbar));

		/// <summary>
		/// Identifies the <see cref="PlotOptionsDisplay"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotOptionsDisplayProperty =
			DependencyProperty.Register("PlotOptionsDisplay", typeof(object), typeof(PlotToolbar));

		/// <summary>
		/// Identifies the <see cref="PlotOptionsDisplayTemplate"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotOptionsDisplayTemplateProperty =
			DependencyProperty.Register("PlotOptionsDisplayTemplate", typeof(DataTemplate), typeof(PlotToolbar));

		/// <summary>
		/// Identifies the <see cref="PlotOptionsDisplayTemplateSelector"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotOptionsDisplayTemplateSelectorProperty =
			DependencyProperty.Register("PlotOptionsDisplayTemplateSelector", typeof(DataTemplateSelector), typeof(PlotToolbar));

		/// <summary>
		/// Identifies the <see cref="PlotOptionsDisplayStringFormat"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty PlotOptionsDisplayStringFormatProperty =
			DependencyProperty.Register("PlotOptionsDisplayStringFormat", typeof(string), typeof(PlotToolbar));

		/// <summary>
		/// Gets or sets the plot mode display object.
		/// </summary>
		public object PlotModeDisplay
		{
			// The content shown in the plot-mode slot. How it is rendered is decided by the
			// template, selector or string format properties that follow.
			get { return this.GetValue(PlotModeDisplayProperty); }
			set { this.SetValue(PlotModeDisplayProperty, value); }
		}

		/// <summary>
		/// Gets or sets the plot mode display template.  This is applied to the <see cref="PlotModeDisplay"/>
		/// when <see cref="PlotModeDisplayTemplateSelector"/> produces a null result.
		/// </summary>
		public DataTemplate PlotModeDisplayTemplate
		{
			// The fallback template, used only when the selector is unset or returns null.
			get { return (DataTemplate)this.GetValue(PlotModeDisplayTemplateProperty); }
			set { this.SetValue(PlotModeDisplayTemplateProperty, value); }
		}

		/// <summary>
		/// Gets or sets the plot mode display template selector.  The result of this object applied
		/// to the <see cref="PlotModeDisplay"/> object is used in place of the <see cref="PlotModeDisplayTemplate"/>.
		/// </summary>
		public DataTemplateSelector PlotModeDisplayTemplateSelector
		{
			// When the selector returns a template, that template takes precedence over
			// PlotModeDisplayTemplate.
			get { return (DataTemplateSelector)this.GetValue(PlotModeDisplayTemplateSelectorProperty); }
			set { this.SetValue(PlotModeDisplayTemplateSelectorProperty, value); }
		}

		/// <summary>
		/// Gets or sets the plot option display string format.  Using this property is equivalent to specifying
		/// a <see cref="DataTemplate"/> to <see cref="PlotModeDisplayTemplate"/> set up with a <see cref="TextBlock"/>
		/// binding on the content using the string format provided in this property.
		/// </summary>
		public string PlotModeDisplayStringFormat
		{
			// Setting this has the same effect as a TextBlock template bound with this format. It
			// is best kept exclusive with the template properties, as with ContentControl.
			get { return (string)this.GetValue(PlotModeDisplayStringFormatProperty); }
			set { this.SetValue(PlotModeDisplayStringFormatProperty, value); }
		}

		/// <summary>
		/// Gets or sets the plot option display object.
		/// </summary>
		public object PlotOptionsDisplay
		{
			// Mirrors PlotModeDisplay for the plot-options slot, and follows the same template,
			// selector and format rules.
			get { return this.GetValue(PlotOptionsDisplayProperty); }
			set { this.SetValue(PlotOptionsDisplayProperty, value); }
		}

		/// <summary>
		/// Gets or sets the plot option display template.  This is applied to the <see cref="PlotOptionsDisplay"/>
		/// when <see cref="PlotOptionsDisplayTemplateSelector"/> produces a null result.
		/// </summary>
		public DataTemplate PlotOptionsDisplayTemplate
		{
			// The fallback template for PlotOptionsDisplay, used when the selector is unset or
			// yields null.
			get { return (DataTemplate)this.GetValue(PlotOptionsDisplayTemplateProperty); }
			set { this.SetValue(PlotOptionsDisplayTemplateProperty, value); }
		}

		/// <summary>
		/// Gets or sets the plot option display template selector.  The result of this object applied
		/// to the <see cref="PlotOptionsDisplay"/> object is used in place of the <see cref="PlotOptionsDisplayTemplate"/>.
		/// </summary>
		public DataTemplateSelector PlotOptionsDisplayTemplateSelector
		{
			// A non-null result from this selector overrides PlotOptionsDisplayTemplate.
			get { return (DataTemplateSelector)this.GetValue(PlotOptionsDisplayTemplateSelectorProperty); }
			set { this.SetValue(PlotOptionsDisplayTemplateSelectorProperty, value); }
		}

		/// <summary>
		/// Gets or sets the plot option display string format.  Using this property is equivalent to specifying
		/// a <see cref="DataTemplate"/> to <see cref="PlotOptionsDisplayTemplate"/> set up with a <see cref="TextBlock"/>
		/// binding on the content using the string format provided in this property.
		/// </summary>
		public string PlotOptionsDisplayStringFormat
		{
			// Shorthand for a TextBlock template using this format, the same as
			// PlotModeDisplayStringFormat but for the options slot.
			get { return (string)this.GetValue(PlotOptionsDisplayStringFormatProperty); }
			set { this.SetValue(PlotOptionsDisplayStringFormatProperty, value); }
		}
		
		/// <summary>
		/// Initializes a new instance of the <see cref="PlotToolbar"/> class.
		/// </summary>
		public PlotToolbar()
		{
			// This loads the XAML tree, including DeletePlotButton. Named elements are null until
			// this call returns.
			this.InitializeComponent();
		}
	}
}

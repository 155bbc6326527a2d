/*
 * Code-behind for a reusable series row that exposes three slots, a description display, series
 * options and a series options header. Each slot has a content value, a DataTemplate, a
 * DataTemplateSelector and a string format, like the Content, ContentTemplate,
 * ContentTemplateSelector and ContentStringFormat of a WPF content control. The properties are
 * plain dependency properties with no metadata, so they default to null and run no change
 * callbacks; the layout in XAML decides how they are shown.
 */
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Interaction logic for SeriesBaseView.xaml
    /// </summary>
    public partial class SeriesBaseView : UserControl
    {
        /// <summary>
        /// InitializeComponent loads the layout from the XAML.
        /// </summary>
        public SeriesBaseView()
        {
            InitializeComponent();
        }

        #region General
        /// <summary>
        /// Content for the description slot; typed as object so any value, view model or element
        /// can be placed there and rendered through the template or selector below.
        /// </summary>
        public static readonly DependencyProperty DescriptionDisplayProperty =
            DependencyProperty.Register(
                "DescriptionDisplay",
                typeof(object),
                typeof(SeriesBaseView));

        /// <summary>
        /// Bindings and XAML set dependency properties through SetValue directly, so logic added to
        /// these wrappers would not run for them; all four groups depend on this.
        /// </summary>
        public object DescriptionDisplay
        {
            get { return GetValue(DescriptionDisplayProperty); }
            set { SetValue(DescriptionDisplayProperty, value); }
        }


        /// <summary>
        /// Template used to render DescriptionDisplay; registered with no default metadata, so it
        /// starts as null.
        /// </summary>
        public static readonly DependencyProperty DescriptionDisplayTemplateProperty =
            DependencyProperty.Register(
                "DescriptionDisplayTemplate",
                typeof(DataTemplate),
                typeof(SeriesBaseView));

        public DataTemplate DescriptionDisplayTemplate
        {
            get { return (DataTemplate)GetValue(DescriptionDisplayTemplateProperty); }
            set { SetValue(DescriptionDisplayTemplateProperty, value); }
        }

        
        /// <summary>
        /// Lets the template for DescriptionDisplay be chosen per value instead of being fixed by
        /// DescriptionDisplayTemplate.
        /// </summary>
        public static readonly DependencyProperty DescriptionDisplayTemplateSelectorProperty =
            DependencyProperty.Register(
                "DescriptionDisplayTemplateSelector",
                typeof(DataTemplateSelector),
                typeof(SeriesBaseView));

        public DataTemplateSelector DescriptionDisplayTemplateSelector
        {
            get { return (DataTemplateSelector)GetValue(DescriptionDisplayTemplateSelectorProperty); }
            set { SetValue(DescriptionDisplayTemplateSelectorProperty, value); }
        }


        /// <summary>
        /// Format string applied to DescriptionDisplay when it is shown as text; the registered
        /// name must equal the wrapper name for XAML and bindings to find it.
        /// </summary>
        public static readonly DependencyProperty DescriptionDisplayStringFormatProperty =
            DependencyProperty.Register("DescriptionDisplayStringFormat", typeof(string), typeof(SeriesBaseView));

        public string DescriptionDisplayStringFormat
        {
            get { return (string)GetValue(DescriptionDisplayStringFormatProperty); }
            set { SetValue(DescriptionDisplayStringFormatProperty, value); }
        }
        #endregion
        #region SeriesOptions

        /// <summary>
        /// Content for the series options slot, filled and rendered the same way as the description
        /// slot.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsProperty =
            DependencyProperty.Register(
                "SeriesOptions",
                typeof(object),
                typeof(SeriesBaseView));

        /// <summary>
        /// The suppression's justification is why the property is typed as object.
        /// </summary>
        [SuppressMessage("Microsoft.Usage", "CA1819:PropertiesShouldNotReturnArrays", Justification = "Dependency properties cannot be generic.")]
        public object SeriesOptions
        {
            get { return GetValue( SeriesOptionsProperty ); }
            set { SetValue( SeriesOptionsProperty, value ); }
        }

        /// <summary>
        /// Template used to render SeriesOptions; it defaults to null with no change callback.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsTemplateProperty =
            DependencyProperty.Register(
                "SeriesOptionsTemplate",
                typeof(DataTemplate),
                typeof(SeriesBaseView));

        public DataTemplate SeriesOptionsTemplate
        {
            get { return (DataTemplate)GetValue(SeriesOptionsTemplateProperty); }
            set { SetValue(SeriesOptionsTemplateProperty, value); }
        }

        /// <summary>
        /// Per-value template choice for SeriesOptions.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsTemplateSelectorProperty =
            DependencyProperty.Register(
                "SeriesOptionsTemplateSelector",
                typeof(DataTemplateSelector),
                typeof(SeriesBaseView));

        public DataTemplateSelector SeriesOptionsTemplateSelector
        {
            get { return (DataTemplateSelector)GetValue(SeriesOptionsTemplateSelectorProperty); }
            set { SetValue(SeriesOptionsTemplateSelectorProperty, value); }
        }

        /// <summary>
        /// Format string for SeriesOptions shown as text.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsStringFormatProperty =
            DependencyProperty.Register("SeriesOptionsStringFormat", typeof(string), typeof(SeriesBaseView));

        public string SeriesOptionsStringFormat
        {
            get { return (string)GetValue(SeriesOptionsStringFormatProperty); }
            set { SetValue(SeriesOptionsStringFormatProperty, value); }
        }
        #endregion
        #region SeriesOptionsHeader

        /// <summary>
        /// Content for the header above the series options, following the same four-property
        /// pattern as the other two slots.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsHeaderProperty =
            DependencyProperty.Register(
                "SeriesOptionsHeader",
                typeof(object),
                typeof(SeriesBaseView));

        [SuppressMessage("Microsoft.Usage", "CA1819:PropertiesShouldNotReturnArrays", Justification = "Dependency properties cannot be generic.")]
        public object SeriesOptionsHeader
        {
            get { return GetValue( SeriesOptionsHeaderProperty ); }
            set { SetValue( SeriesOptionsHeaderProperty, value ); }
        }

        /// <summary>
        /// Template used to render SeriesOptionsHeader.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsHeaderTemplateProperty =
            DependencyProperty.Register(
                "SeriesOptionsHeaderTemplate",
                typeof(DataTemplate),
                typeof(SeriesBaseView));

        public DataTemplate SeriesOptionsHeaderTemplate
        {
            get { return (DataTemplate)GetValue(SeriesOptionsHeaderTemplateProperty); }
            set { SetValue(SeriesOptionsHeaderTemplateProperty, value); }
        }

        /// <summary>
        /// Per-value template choice for SeriesOptionsHeader.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsHeaderTemplateSelectorProperty =
            DependencyProperty.Register(
                "SeriesOptionsHeaderTemplateSelector",
                typeof(DataTemplateSelector),
                typeof(SeriesBaseView));

        public DataTemplateSelector SeriesOptionsHeaderTemplateSelector
        {
            get { return (DataTemplateSelector)GetValue(SeriesOptionsHeaderTemplateSelectorProperty); }
            set { SetValue(SeriesOptionsHeaderTemplateSelectorProperty, value); }
        }

        /// <summary>
        /// Format string for SeriesOptionsHeader shown as text; like every property here, it is
        /// owned by SeriesBaseView and has no metadata.
        /// </summary>
        public static readonly DependencyProperty SeriesOptionsHeaderStringFormatProperty =
            DependencyProperty.Register("SeriesOptionsHeaderStringFormat", typeof(string), typeof(SeriesBaseView));

        public string SeriesOptionsHeaderStringFormat
        {
            get { return (string)GetValue(SeriesOptionsHeaderStringFormatProperty); }
            set { SetValue(SeriesOptionsHeaderStringFormatProperty, value); }
        }
        #endregion
    }
}

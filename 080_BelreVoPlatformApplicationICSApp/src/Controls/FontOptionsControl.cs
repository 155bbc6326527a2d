namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Globalization;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Media;

    using BelreVo.Platform.Application.ICS.Application.InputMasks;
    using BelreVo.Platform.WelleDor.Formatter.Controls;
    using BelreVo.Platform.WelleDor.Formatter.Converters;
    using BelreVo.Interop.WelleDor;

    /// <summary>Interaction logic for FontOptionsControl.xaml</summary>
    public partial class FontOptionsControl
    {
        /// <summary>Input masks used by the <see cref="FontOptionsControl"/>.</summary>
        public static class InputMasks
        {
            /// <summary>Gets the positive double mask instance.</summary>
            public static readonly IInputMask PositiveDouble = new PositiveDoubleMask();
        }

        /// <summary>Identifies the <see cref="FontFamilyOptions"/> dependency property.</summary>
        public static readonly DependencyProperty FontFamilyOptionsProperty = DependencyProperty.Register(
            "FontFamilyOptions",
            typeof(IEnumerable<FontFamily>),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(Fonts.SystemFontFamilies));

        /// <summary>Identifies the <see cref="SelectedFontFamily"/> dependency property.</summary>
        public static readonly DependencyProperty SelectedFontFamilyProperty = DependencyProperty.Register(
            "SelectedFontFamily",
            typeof(FontFamily),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(new FontFamily("Arial")) { BindsTwoWayByDefault = true });

        /// <summary>Identifies the <see cref="FontSizeOptions"/> dependency property.</summary>
        public static readonly DependencyProperty FontSizeOptionsProperty = DependencyProperty.Register(
            "FontSizeOptions",
            typeof(IEnumerable<double>),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(GenerateFontSizes()));

        /// <summary>Identifies the <see cref="SelectedFontSize"/> dependency property.</summary>
        public static readonly DependencyProperty SelectedFontSizeProperty = DependencyProperty.Register(
            "SelectedFontSize",
            typeof(double),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(12d) { BindsTwoWayByDefault = true });

        /// <summary>Identifies the <see cref="FontColorPalette"/> dependency property.</summary>
        public static readonly DependencyProperty FontColorPaletteProperty = DependencyProperty.Register(
            "FontColorPalette",
            typeof(IEnumerable<ChartColorData>),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(ChartColorPicker.ColorPaletteProperty.DefaultMetadata.DefaultValue));

        /// <summary>Identifies the <see cref="AutomaticFontColor"/> dependency property.</summary>
        public static readonly DependencyProperty AutomaticFontColorProperty = DependencyProperty.Register(
            "AutomaticFontColor",
            typeof(Color),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(ChartColorPicker.AutomaticColorProperty.DefaultMetadata.DefaultValue));

        /// <summary>Identifies the <see cref="SelectedFontColor"/> dependency property.</summary>
        public static readonly DependencyProperty SelectedFontColorProperty = DependencyProperty.Register(
            "SelectedFontColor",
            typeof(ChartColorData),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(ChartColorPicker.ColorDataProperty.DefaultMetadata.DefaultValue) { BindsTwoWayByDefault = true });

        /// <summary>Identifies the <see cref="TextAlignmentOptions"/> dependency property.</summary>
        public static readonly DependencyProperty TextAlignmentOptionsProperty = DependencyProperty.Register(
            "TextAlignmentOptions",
            typeof(IEnumerable<TextAlignment>),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(GenerateAlignmentOptions()));

        /// <summary>Identifies the <see cref="SelectedTextAlignment"/> dependency property.</summary>
        public static readonly DependencyProperty SelectedTextAlignmentProperty = DependencyProperty.Register(
            "SelectedTextAlignment",
            typeof(TextAlignment),
            typeof(FontOptionsControl),
            new FrameworkPropertyMetadata(TextAlignment.Center) { BindsTwoWayByDefault = true });

        /// <summary>Initializes a new instance of the <see cref="FontOptionsControl"/> class.</summary>
        public FontOptionsControl()
        {
            // Loads the XAML, which wires the editable font-size box to the pasting and text-input
            // handlers below.
            this.InitializeComponent();
        }

        /// <summary>Gets or sets the font family options.</summary>
        /// <value>The font family options.</value>
        public IEnumerable<FontFamily> FontFamilyOptions
        {
            get { return (IEnumerable<FontFamily>)this.GetValue(FontFamilyOptionsProperty); }
            set { this.SetValue(FontFamilyOptionsProperty, value); }
        }

        /// <summary>Gets or sets the selected font family.</summary>
        /// <value>
        /// The selected font family.
        /// </value>
        public FontFamily SelectedFontFamily
        {
            get { return (FontFamily)this.GetValue(SelectedFontFamilyProperty); }
            set { this.SetValue(SelectedFontFamilyProperty, value); }
        }

        /// <summary>Gets or sets the font size options.</summary>
        /// <value>The font size options.</value>
        public IEnumerable<double> FontSizeOptions
        {
            get { return (IEnumerable<double>)this.GetValue(FontSizeOptionsProperty); }
            set { this.SetValue(FontSizeOptionsProperty, value); }
        }

        /// <summary>Gets or sets the selected font size.</summary>
        /// <value>The selected font size.</value>
        public double SelectedFontSize
        {
            get { return (double)this.GetValue(SelectedFontSizeProperty); }
            set { this.SetValue(SelectedFontSizeProperty, value); }
        }

        /// <summary>Gets or sets the font color palette.</summary>
        /// <value>The font color palette.</value>
        public IEnumerable<ChartColorData> FontColorPalette
        {
            get { return (IEnumerable<ChartColorData>)this.GetValue(FontColorPaletteProperty); }
            set { this.SetValue(FontColorPaletteProperty, value); }
        }

        /// <summary>Gets or sets the color of automatic.</summary>
        /// <value>The color of automatic.</value>
        public Color AutomaticFontColor
        {
            get { return (Color)this.GetValue(AutomaticFontColorProperty); }
            set { this.SetValue(AutomaticFontColorProperty, value); }
        }

        /// <summary>Gets or sets the selected font color.</summary>
        /// <value>The selected font color.</value>
        public ChartColorData SelectedFontColor
        {
            get { return (ChartColorData)this.GetValue(SelectedFontColorProperty); }
            set { this.SetValue(SelectedFontColorProperty, value); }
        }

        /// <summary>Gets the font color of a chart object.</summary>
        /// <param name="chart">The chart.</param>
        /// <param name="objectName">Name of the chart object.</param>
        /// <returns>The font color of the chart object as an automatic chart color.</returns>
        public static ChartColorData GetFontColorFromFdsChart(BelreVo.Interop.ZendeNia.ALVATECChart chart, string objectName = "")
        {
            // Code Contracts precondition: the chart must not be null. The object name defaults to
            // empty, and the attribute is read with that name as given.
            Contract.Requires(chart != null);

            // The FontColor attribute is cast straight to int, so a chart that returns another
            // type throws InvalidCastException here.
            int optionColor = (int)chart.GetAttribute(objectName, 0, "FontColor");
            // The chart colour is always wrapped as an automatic chart colour, never as a chosen
            // one.
            ChartColorData chartColor = ChartColorData.CreateAutomaticChartColor(
                (Color)new FDSChartColorConverter().Convert(optionColor, typeof(Color), null, CultureInfo.CurrentCulture));

            return chartColor;
        }

        /// <summary>Gets or sets the available text alignment options.</summary>
        /// <value>The available text alignment options.</value>
        public IEnumerable<TextAlignment> TextAlignmentOptions
        {
            get { return (IEnumerable<TextAlignment>)this.GetValue(TextAlignmentOptionsProperty); }
            set { this.SetValue(TextAlignmentOptionsProperty, value); }
        }

        /// <summary>Gets or sets the selected text alignment.</summary>
        /// <value>The selected text alignment.</value>
        public TextAlignment SelectedTextAlignment
        {
            get { return (TextAlignment)this.GetValue(SelectedTextAlignmentProperty); }
            set { this.SetValue(SelectedTextAlignmentProperty, value); }
        }

        /// <summary>Generates the alignment options.</summary>
        /// <returns>An enumeration of the <see cref="TextAlignment"/> values.</returns>
        [Pure]
        private static IEnumerable<TextAlignment> GenerateAlignmentOptions()
        {
            Contract.Ensures(Contract.Result<IEnumerable<TextAlignment>>() != null);

            // Lists every TextAlignment member in declaration order, so any member added to the
            // enum shows up without other changes.
            return Enum.GetValues(typeof(TextAlignment)).Cast<TextAlignment>();
        }

        /// <summary>Generates the font sizes.</summary>
        /// <returns>An enumeration of available font sizes.</returns>
        [Pure]
        private static IEnumerable<double> GenerateFontSizes()
        {
            // The list is never empty, and its default of 12 is one of the entries. An editable
            // combo box still accepts sizes that are not listed.
            Contract.Ensures(Contract.Result<IEnumerable<double>>() != null);

            // Steps grow with size: 1 up to 12, then 2 up to 36, 6 up to 72, then 10, 12 and 14.
            yield return 8;
            yield return 9;
            yield return 10;
            yield return 11;
            yield return 12;
            yield return 14;
            yield return 16;
            yield return 18;
            yield return 20;
            yield return 22;
            yield return 24;
            yield return 26;
            yield return 28;
            yield return 30;
            yield return 32;
            yield return 34;
            yield return 36;
            yield return 42;
            yield return 48;
            yield return 54;
            yield return 60;
            yield return 66;
            yield return 72;
            yield return 82;
            yield return 94;
            yield return 108;
        }

        /// <summary>Handles DataObject.Pasting for the SelectedItem editable combo box.</summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="DataObjectPastingEventArgs"/> instance containing the event data.</param>
        private void OnFontSizeSelectedItemPasting(object sender, DataObjectPastingEventArgs e)
        {
            // The sender cast assumes this handler is attached only to a ComboBox, as the XAML
            // does.
            var comboBox = (System.Windows.Controls.ComboBox)sender;
            // Pasted data with no text form gives null here, and appending null to the text leaves
            // it unchanged.
            var pasted = (string)e.DataObject.GetData(typeof(string));
            // Checks the text as it would be after the paste. It appends to the end and ignores
            // the caret and any selected text, so a paste that replaces a selection can be judged
            // on the wrong string.
            string errorMessage = InputMasks.PositiveDouble.Mask(comboBox.Text + pasted);
            // The tooltip is set on the whole control, not on the combo box, and is cleared again
            // when the text passes the mask.
            this.ToolTip = string.IsNullOrEmpty(errorMessage) ? null : errorMessage;

            // Equals throws when Mask returns null, although the line above allows null. Only an
            // empty string counts as valid here.
            if (errorMessage.Equals(string.Empty))
            {
                return;
            }

            // Cancels the paste, so invalid text never reaches the combo box or the two-way
            // SelectedFontSize binding.
            e.CancelCommand();
        }

        /// <summary>Handles PreviewTextInput for the SelectedItem editable combo box.</summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="TextCompositionEventArgs"/> instance containing the event data.</param>
        private void OnFontSizeSelectedItemPreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            var comboBox = (System.Windows.Controls.ComboBox)sender;
            // Same check as for pasting: the typed text is appended to the end of the current
            // text, whatever the caret position.
            string errorMessage = InputMasks.PositiveDouble.Mask(comboBox.Text + e.Text);
            this.ToolTip = string.IsNullOrEmpty(errorMessage) ? null : errorMessage;

            if (errorMessage.Equals(string.Empty))
            {
                return;
            }

            // Marking the event handled stops the character from being inserted.
            e.Handled = true;
        }
    }
}

using System;
using System.Linq;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Windows;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.WelleDor.Formatter.Controls;
using BelreVo.Platform.WelleDor.Formatter.Controls.Extensions;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using FCPosition = BelreVo.Interop.WelleDor.FCPosition;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    /// <summary>
    /// Holds the editable copy of a series' font settings and writes them back as a new
    /// SeriesFontOptionsInfo option when asked.
    /// </summary>
    internal class SeriesFontOptionsViewModel : ToolOptionViewModelBase<SeriesFontOptionsInfo>
    {
        #region Fields

        private IEnumerable<FontFamily> _fontFamilyOptions;
        private FontFamily _selectedFontFamily;
        private readonly IEnumerable<TextAlignment> _textAlignmentOptions;
        private TextAlignment _selectedTextAlignment;
        private Color _automaticFontColor;
        private readonly IEnumerable<ChartColorData> _fontColorPalette;
        private ChartColorData _selectedFontColor;
        private IEnumerable<double> _fontSizeOptions;
        private double _selectedFontSize;

        #endregion

        #region Properties
        /// <summary>
        ///     Available font families.
        /// </summary>
        public IEnumerable<FontFamily> FontFamilyOptions { get { return _fontFamilyOptions; } }

        /// <summary>
        ///     The selected font family.
        /// </summary>
        public FontFamily SelectedFontFamily
        {
            get { return _selectedFontFamily; }
            set { SetProperty(ref _selectedFontFamily, value, "SelectedFontFamily"); }
        }

        /// <summary>
        ///     Available text alignments.
        /// </summary>
        public IEnumerable<TextAlignment> TextAlignmentOptions { get { return _textAlignmentOptions; } }

        /// <summary>
        ///     The selected text alignment.
        /// </summary>
        public TextAlignment SelectedTextAlignment 
        {
            get { return _selectedTextAlignment; }
            set { SetProperty(ref _selectedTextAlignment, value, "SelectedTextAlignment"); }
        }

        /// <summary>
        /// Automatic font color.
        /// </summary>
        public Color AutomaticFontColor 
        { 
            get { return _automaticFontColor; }
            set { SetProperty(ref _automaticFontColor, value, "AutomaticFontColor"); }
        }


        /// <summary>
        ///     Color palette for selecting font color.
        /// </summary>
        public IEnumerable<ChartColorData> FontColorPalette { get { return _fontColorPalette; } }

        /// <summary>
        ///     The selected font color. (Null indicates automatic color).
        /// </summary>
        public ChartColorData SelectedFontColor 
        {
            get { return _selectedFontColor; }
            set { SetProperty(ref _selectedFontColor, value, "SelectedFontColor"); }
        }

        /// <summary>
        ///     Available font sizes.
        /// </summary>
        public IEnumerable<double> FontSizeOptions 
        { 
            get { return _fontSizeOptions; }
        }

        /// <summary>
        ///     The selected font size.
        /// </summary>
        public double SelectedFontSize 
        {
            get { return _selectedFontSize; }
            set { SetProperty(ref _selectedFontSize, value, "SelectedFontSize"); }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Instantiates a new instance of SeriesFontOptionsViewModel.
        /// </summary>
        /// <param name="services">Service provider that is set up for a UI thread.</param>
        /// <param name="option">ConfigurationOption being viewmodeled.</param>
        /// <param name="displayLabel">Label to display in the UI.</param>
        public SeriesFontOptionsViewModel(
            [UIServices] IServiceProvider services,
            ConfigurationOption<SeriesFontOptionsInfo> option,
            string displayLabel)
            : base(services, option, displayLabel)
        {
            // The fields below are assigned directly rather than through the setters, so no change
            // notifications fire during construction.
            var value = option.Value; 

            // There is no intrinsic collection for text alignments.
            _textAlignmentOptions = GenerateTextAlignmentOptions();

            // Borrow default metadata from font options control.
            _fontSizeOptions = (IEnumerable<double>)FontOptionsControl.FontSizeOptionsProperty.DefaultMetadata.DefaultValue;
            // The option lists are the control's shared default values, so the panel offers the
            // same choices as FontOptionsControl.
            _fontFamilyOptions = (IEnumerable<FontFamily>)FontOptionsControl.FontFamilyOptionsProperty.DefaultMetadata.DefaultValue;
            
            // The ChartColorDataExt automatic color defaults to black if not.
            _automaticFontColor = Colors.Black;
            // This throws when the UI services do not provide an IChartWrapper, so the view model
            // only works inside a chart's UI scope.
            var chartWrapper = services.GetServiceOrThrow<IChartWrapper>();
            var ics = chartWrapper.GetUnderlyingChartObject();

            // The palette is copied once here, and later changes to the chart's palette do not
            // reach an open panel.
            _fontColorPalette = ics.GetSeriesColorPalette().ToList();

            // ...So in the application assume all explicit colors will always come from palette.
            _selectedFontFamily = value.FontFamily;
            // The font color becomes a ChartColorData, which is turned back into a FontColor only
            // when the option is generated. A null value.FontColor breaks the Convert
            // precondition.
            _selectedFontColor = Convert(value.FontColor);
            _selectedFontSize = value.FontSize;
            // The stored FCPosition is mapped to the WPF alignment used by the alignment options.
            _selectedTextAlignment = Convert(value.TextAlignment);
        }
        #endregion
        #region Methods

        /// <summary>
        /// All the work is synchronous, so the task returned here is already complete.
        /// </summary>
        public override System.Threading.Tasks.Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            return Core.Tasks.FromResult(GenerateConfigurationOption());
        }

        private ConfigurationOption GenerateConfigurationOption()
        {
            // The option is rebuilt from the current selections each time this runs. A
            // SelectedFontColor of null breaks the Convert precondition.
            return new ConfigurationOption<SeriesFontOptionsInfo>(OptionDescriptor,
                new SeriesFontOptionsInfo(
                    SelectedFontFamily,
                    SelectedFontSize,
                    Convert(SelectedFontColor),
                    Convert(SelectedTextAlignment)
                ));
        }

        /// <summary>
        /// The order Left, Center, Right is the order the choices are shown in. The iterator runs
        /// again on each enumeration.
        /// </summary>
        private static IEnumerable<TextAlignment> GenerateTextAlignmentOptions()
        {
            yield return TextAlignment.Left;
            yield return TextAlignment.Center;
            yield return TextAlignment.Right;
        }

        /// <summary>
        ///     Convert FontColor to GenericChartColorData.
        /// </summary>
        private static ChartColorData Convert(FontColor fontColor)
        {
            Contract.Requires(fontColor != null);
            // An automatic FontColor still passes its Color on, so the swatch can show what
            // automatic will look like.
            return fontColor.IsAutomatic
                ? ChartColorData.CreateAutomaticChartColor(fontColor.Color)
                : ChartColorData.CreateDefinedChartColor(fontColor.Color);
        }

        /// <summary>
        ///     Convert GenericChartColorData to FontColor.
        /// </summary>
        private static FontColor Convert(ChartColorData fontColor)
        {
            // A null SelectedFontColor breaks this precondition, so a view that sets null for
            // automatic has to pass an automatic ChartColorData instead.
            Contract.Requires(fontColor != null);

            // Assume that non-automatic colors will always come from the palette.
            return fontColor.IsAutomatic
                ? FontColor.CreateAutomaticColor()
                : FontColor.CreateExplicitColor(fontColor.Color);
        }

        /// <summary>
        ///     Convert TextAlignment to GenericTextAlignment.
        /// </summary>
        private static TextAlignment Convert(FCPosition textAlignment)
        {
            // Every FCPosition other than epLeft and epRight shows as Center, so a stored
            // non-middle value such as a justified one becomes epMiddle once the option is saved
            // again.
            switch (textAlignment)
            {
                case FCPosition.FC_POSITION_LEFT:
                    return TextAlignment.Left;
                case FCPosition.FC_POSITION_RIGHT:
                    return TextAlignment.Right;
                default:
                    return TextAlignment.Center;
            }
        }

        /// <summary>
        ///     Convert GenericTextAlignment to TextAlignment.
        /// </summary>
        private static FCPosition Convert(TextAlignment textAlignment)
        {
            switch (textAlignment)
            {
                case TextAlignment.Left:
                    return FCPosition.FC_POSITION_LEFT;
                case TextAlignment.Right:
                    return FCPosition.FC_POSITION_RIGHT;
                default:
                    return FCPosition.FC_POSITION_CENTER;
            }
        }
        #endregion
    }
}

using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.WelleDor.Formatter.Controls;
using BelreVo.Platform.WelleDor.Formatter.Controls.Extensions;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    /// Option view model for a series color data.
    /// </summary>
    public class ColorToolOptionViewModel : ToolOptionViewModelBase<SeriesColorInfo>
    {
        /// <summary>
        /// Color data that's selected by tool option.
        /// </summary>
        private readonly ObservableProperty<ChartColorData> _selectedColorData;

        /// <summary>
        /// Palette of available colors to use for the tool. This includes automatic and fixed colors.
        /// </summary>
        private readonly IList<ChartColorData> _colorPalette;

        /// <summary>
        /// Color that will be used if this drawing was configured to automatically
        /// use the in series stylesets color.
        /// </summary>
        private readonly ObservableProperty<System.Windows.Media.Color> _automaticColor;

        /// <summary>
        /// Stlyeset number when this view model was instantiated.
        ///
        /// This will be used to facilitate availability of the automatic style mode.
        /// </summary>
        private readonly int _cachedSeriesStylesetNumber;

        /// <summary>
        /// Property to expose selected color data.
        /// </summary>
        public ChartColorData SelectedColorData
        {
            get
            {
                return _selectedColorData.Value;
            }

            set
            {
                _selectedColorData.Value = value;
            }
        }

        /// <summary>
        /// Property to expose available colors palette.
        /// </summary>
        public IEnumerable<ChartColorData> ColorPalette
        {
            get
            {
                return _colorPalette;
            }
        }

        /// <summary>
        /// Property to expose the color used when automatically following the series colors.
        /// </summary>
        public System.Windows.Media.Color AutomaticColor
        {
            get
            {
                return _automaticColor.Value;
            }

            set
            {
                _automaticColor.Value = value;
            }
        }

        /// <summary>
        /// Asynchronously generates a configuration option from the view model.
        /// </summary>
        /// <returns>Returns newly generated configuration option task.</returns>
        /// <remarks>When the configuration option has no value due to an empty
        /// control, caller should substitute in an appropriate default value using
        /// ConfigurationOption.OverrideValueFactory.</remarks>
        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            return Tasks.FromResult(
                new ConfigurationOption<SeriesColorInfo>(
                    OptionDescriptor,
                    TransformChartColorDataIntoOptionValue(SelectedColorData)) as ConfigurationOption);
        }

        /// <summary>
        /// Generates a color configuration option based on the state of the view model.
        /// </summary>
        /// <returns>Returns newly generated number configuration option.</returns>
        public SeriesColorInfo GenerateConfigurationOptionValue()
        {
            return TransformChartColorDataIntoOptionValue(SelectedColorData);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="services">Model and UI service provider.</param>
        /// <param name="option">Color option.</param>
        /// <param name="valueLabel">Label to associate with the configured value.</param>
        public ColorToolOptionViewModel(
            [UIServices] IServiceProvider services,
            ConfigurationOption<SeriesColorInfo> option,
            string valueLabel)
            : base(services, option, valueLabel)
        {
            var chartObject = services.GetServiceOrThrow<IChartWrapper>().GetUnderlyingChartObject();
            _colorPalette = chartObject.GetSeriesColorPalette().ToList();
            // The styleset number is captured once here, and any later automatic choice maps back
            // to this number rather than to the palette entry picked.
            _cachedSeriesStylesetNumber = option.Value.StylesetSeriesNumber;

            // Guards the index: a styleset number at or beyond the palette length falls back to
            // the first palette color.
            if (_cachedSeriesStylesetNumber < _colorPalette.Count)
            {
                _automaticColor = CreateProperty(
                    "AutomaticColor",
                    _colorPalette[_cachedSeriesStylesetNumber].Color);
            }
            else
            {
                // First() throws on an empty palette, so at least one series color must be
                // available.
                _automaticColor = CreateProperty(
                    "AutomaticColor",
                    _colorPalette.First().Color);
            }

            // Must come after AutomaticColor is set, because TransformOptionValue may read it when
            // the styleset number is out of range.
            _selectedColorData = CreateProperty(
                "SelectedColorData",
                TransformOptionValue(Value));
        }

        /// <summary>
        /// Transforms the textual representation of the configured value into the underlying type.
        /// </summary>
        /// <param name="colorInfo">Specifies an instance of SeriesColorInfo a describes the configured color.</param>
        /// <returns>Returns an instance of ChartColorData.</returns>
        private ChartColorData TransformOptionValue(SeriesColorInfo colorInfo)
        {
            Contract.Requires(colorInfo != null);
            // Only the in-series and explicit modes are handled; any other mode throws.
            switch (colorInfo.Mode)
            {
                case SeriesColorMode.StylesetSeriesNumber:
                    var stylesetNumber = colorInfo.StylesetSeriesNumber;
                    // An out-of-range styleset number yields null from ElementAtOrDefault, so the
                    // cached automatic color is used instead; either way the result is marked
                    // automatic.
                    return (_colorPalette.ElementAtOrDefault(stylesetNumber) ??
                                       AutomaticColor.AsAutomaticChartColor()).Color.AsAutomaticChartColor();

                case SeriesColorMode.Explicit:
                    return colorInfo.ExplicitColor.AsDefinedChartColor();

                default:
                    throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Transforms the specified color data into a color info instance.
        /// </summary>
        /// <param name="colorData">Specifies an instance of ChartColorData that describes the current color of a specific series style.</param>
        /// <returns>Returns a corresponding instance of SeriesColorInfo</returns>
        private SeriesColorInfo TransformChartColorDataIntoOptionValue(ChartColorData colorData)
        {
            Contract.Requires(colorData != null);
            // An automatic selection keeps no color of its own, only the styleset number cached at
            // construction.
            if (colorData.IsAutomatic)
            {
                return SeriesColorInfo.CreateSeriesNumber(_cachedSeriesStylesetNumber);
            }
            else
            {
                return SeriesColorInfo.CreateFromColor(colorData.Color);
            }
        }
    }
}

/*
 * Edits the settings of three standard-deviation band lines and turns them back into a
 * configuration option. The constructor splits the incoming StandardDeviationBandsLineOptionsInfo
 * into three groups, one per band, each with its own ColorToolOptionViewModel for the color and
 * observable properties for width, style and the enabled flag. The public properties only read and
 * write those backing objects. GenerateConfigurationOptionAsync reads the current values of all
 * three groups and rebuilds a StandardDeviationBandsLineOptionsInfo under the same
 * OptionDescriptor, so edits made through the properties reach a result only when it is called.
 */
using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.WelleDor.Formatter.Controls;
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    public class StandardDeviationBandsLineOptionsViewModel : ToolOptionViewModelBase
    {
        /// <summary>
        /// These strings hold exactly the names of IsFirstDeviationEnabled,
        /// IsSecondDeviationEnabled and IsThirdDeviationEnabled and go to CreateProperty in place
        /// of nameof, so renaming one of those properties means editing its constant too.
        /// </summary>
        private const string IsFirstDeviationEnabledPropertyName = "IsFirstDeviationEnabled";
        private const string IsSecondDeviationEnabledPropertyName = "IsSecondDeviationEnabled";
        private const string IsThirdDeviationEnabledPropertyName = "IsThirdDeviationEnabled";

        /// <summary>
        /// Each band keeps four pieces of state, a color view model plus width, style and enabled
        /// properties, all readonly and set once in the constructor.
        /// </summary>
        private readonly ColorToolOptionViewModel _firstDeviationColorToolOptionViewModel;
        private readonly ObservableProperty<int> _firstDeviationLineWidth, _firstDeviationLineStyle;
        private readonly ObservableProperty<bool> _isFirstDeviationEnabled;
        private readonly ColorToolOptionViewModel _secondDeviationColorToolOptionViewModel;
        private readonly ObservableProperty<bool> _isSecondDeviationEnabled;
        private readonly ObservableProperty<int> _secondDeviationLineWidth, _secondDeviationLineStyle;
        private readonly ColorToolOptionViewModel _thirdDeviationColorToolOptionViewModel;
        private readonly ObservableProperty<int> _thirdDeviationLineWidth, _thirdDeviationLineStyle;
        private readonly ObservableProperty<bool> _isThirdDeviationEnabled;

        public ChartColorData FirstDeviationLineColor
        {
            get => _firstDeviationColorToolOptionViewModel.SelectedColorData;
            set => _firstDeviationColorToolOptionViewModel.SelectedColorData = value;
        }

        /// <summary>
        /// The palette is read from the first band's color view model only; the second and third
        /// are not consulted for it.
        /// </summary>
        public IEnumerable<ChartColorData> ColorPalette => _firstDeviationColorToolOptionViewModel.ColorPalette;

        /// <summary>
        /// There is a single automatic color property, and it is backed by the first band's color
        /// view model.
        /// </summary>
        public System.Windows.Media.Color FirstDeviationAutomaticColor
        {
            get => _firstDeviationColorToolOptionViewModel.AutomaticColor;
            set => _firstDeviationColorToolOptionViewModel.AutomaticColor = value;
        }
        public int FirstDeviationLineWidth
        {
            get => _firstDeviationLineWidth.Value;
            set => _firstDeviationLineWidth.Value = value;
        }
        public int FirstDeviationLineStyle
        {
            get => _firstDeviationLineStyle.Value;
            set => _firstDeviationLineStyle.Value = value;
        }
        public bool IsFirstDeviationEnabled
        {
            get => _isFirstDeviationEnabled.Value;
            set => _isFirstDeviationEnabled.Value = value;
        }

        public ChartColorData SecondDeviationLineColor
        {
            get => _secondDeviationColorToolOptionViewModel.SelectedColorData;
            set => _secondDeviationColorToolOptionViewModel.SelectedColorData = value;
        }
        public int SecondDeviationLineWidth
        {
            get => _secondDeviationLineWidth.Value;
            set => _secondDeviationLineWidth.Value = value;
        }
        public int SecondDeviationLineStyle
        {
            get => _secondDeviationLineStyle.Value;
            set => _secondDeviationLineStyle.Value = value;
        }
        public bool IsSecondDeviationEnabled
        {
            get => _isSecondDeviationEnabled.Value;
            set => _isSecondDeviationEnabled.Value = value;
        }

        public ChartColorData ThirdDeviationLineColor
        {
            get => _thirdDeviationColorToolOptionViewModel.SelectedColorData;
            set => _thirdDeviationColorToolOptionViewModel.SelectedColorData = value;
        }
        public int ThirdDeviationLineWidth
        {
            get => _thirdDeviationLineWidth.Value;
            set => _thirdDeviationLineWidth.Value = value;
        }
        public int ThirdDeviationLineStyle
        {
            get => _thirdDeviationLineStyle.Value;
            set => _thirdDeviationLineStyle.Value = value;
        }
        public bool IsThirdDeviationEnabled
        {
            get => _isThirdDeviationEnabled.Value;
            set => _isThirdDeviationEnabled.Value = value;
        }

        /// <summary>
        /// The base constructor receives the whole option first; then the bands are set up in the
        /// order first, second, third from lineOptions.Value, each through the same five steps.
        /// </summary>
        public StandardDeviationBandsLineOptionsViewModel([UIServices] IServiceProvider services, ConfigurationOption<StandardDeviationBandsLineOptionsInfo> lineOptions, string valueLabel) : base(services, lineOptions, valueLabel)
        {
            var firstDeviationLineOptions = lineOptions.Value.FirstDeviationLineOptions;
            // The band's color gets its own ConfigurationOption built from the parent's Descriptor
            // and the band's LineColor, with an empty label, so this color view model works on
            // that band's SeriesColorInfo alone.
            _firstDeviationColorToolOptionViewModel = new ColorToolOptionViewModel(services, new ConfigurationOption<SeriesColorInfo>(lineOptions.Descriptor, firstDeviationLineOptions.LineColor), string.Empty);
            // ForwardProperty is handed this view model, the color view model's SelectedColorData
            // and the matching FirstDeviationLineColor property, with OnPropertyChanged as the
            // callback.
            _firstDeviationColorToolOptionViewModel.ForwardProperty(this, src => src.SelectedColorData, () => FirstDeviationLineColor, OnPropertyChanged);
            _firstDeviationColorToolOptionViewModel.ForwardProperty(this, src => src.AutomaticColor, () => FirstDeviationAutomaticColor, OnPropertyChanged);
            // CreateProperty takes the property name and the band's stored value as the starting
            // value; for example a stored LineWidth of 2 makes FirstDeviationLineWidth read 2
            // until it is set.
            _firstDeviationLineWidth = CreateProperty(nameof(FirstDeviationLineWidth), firstDeviationLineOptions.LineWidth);
            _firstDeviationLineStyle = CreateProperty(nameof(FirstDeviationLineStyle), firstDeviationLineOptions.LineStyle);
            // IsLineEnabled seeds the flag, which is written back as the fourth argument in
            // GenerateConfigurationOptionAsync.
            _isFirstDeviationEnabled = CreateProperty(IsFirstDeviationEnabledPropertyName, firstDeviationLineOptions.IsLineEnabled);

            var secondDeviationLineOptions = lineOptions.Value.SecondDeviationLineOptions;
            _secondDeviationColorToolOptionViewModel = new ColorToolOptionViewModel(services, new ConfigurationOption<SeriesColorInfo>(lineOptions.Descriptor, secondDeviationLineOptions.LineColor), string.Empty);
            _secondDeviationColorToolOptionViewModel.ForwardProperty(this, src => src.SelectedColorData, () => SecondDeviationLineColor, OnPropertyChanged);
            _secondDeviationColorToolOptionViewModel.ForwardProperty(this, src => src.AutomaticColor, () => FirstDeviationAutomaticColor, OnPropertyChanged);
            _secondDeviationLineWidth = CreateProperty(nameof(SecondDeviationLineWidth), secondDeviationLineOptions.LineWidth);
            _secondDeviationLineStyle = CreateProperty(nameof(SecondDeviationLineStyle), secondDeviationLineOptions.LineStyle);
            _isSecondDeviationEnabled = CreateProperty(IsSecondDeviationEnabledPropertyName, secondDeviationLineOptions.IsLineEnabled);

            var thirdDeviationLineOptions = lineOptions.Value.ThirdDeviationLineOptions;
            _thirdDeviationColorToolOptionViewModel = new ColorToolOptionViewModel(services, new ConfigurationOption<SeriesColorInfo>(lineOptions.Descriptor, thirdDeviationLineOptions.LineColor), string.Empty);
            _thirdDeviationColorToolOptionViewModel.ForwardProperty(this, src => src.SelectedColorData, () => ThirdDeviationLineColor, OnPropertyChanged);
            _thirdDeviationColorToolOptionViewModel.ForwardProperty(this, src => src.AutomaticColor, () => FirstDeviationAutomaticColor, OnPropertyChanged);
            _thirdDeviationLineWidth = CreateProperty(nameof(ThirdDeviationLineWidth), thirdDeviationLineOptions.LineWidth);
            _thirdDeviationLineStyle = CreateProperty(nameof(ThirdDeviationLineStyle), thirdDeviationLineOptions.LineStyle);
            _isThirdDeviationEnabled = CreateProperty(IsThirdDeviationEnabledPropertyName, thirdDeviationLineOptions.IsLineEnabled);
        }

        /// <inheritdoc cref="ToolOptionViewModelBase.GenerateConfigurationOptionAsync"/>
        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // Nothing is awaited: the option is built from the current property values and wrapped
            // by Tasks.FromResult. Each OptionalSeriesLineOptionsInfo takes color, width, style
            // and enabled flag in that order, and the three go in first, second, third, matching
            // where the constructor read them. Colors come from each color view model's
            // GenerateConfigurationOptionValue rather than from the LineColor properties.
            return Tasks.FromResult<ConfigurationOption>(new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(OptionDescriptor, new StandardDeviationBandsLineOptionsInfo(
                new OptionalSeriesLineOptionsInfo(
                    _firstDeviationColorToolOptionViewModel.GenerateConfigurationOptionValue(),
                    FirstDeviationLineWidth,
                    FirstDeviationLineStyle,
                    IsFirstDeviationEnabled),
                new OptionalSeriesLineOptionsInfo(
                    _secondDeviationColorToolOptionViewModel.GenerateConfigurationOptionValue(),
                    SecondDeviationLineWidth,
                    SecondDeviationLineStyle,
                    IsSecondDeviationEnabled),
                new OptionalSeriesLineOptionsInfo(
                    _thirdDeviationColorToolOptionViewModel.GenerateConfigurationOptionValue(),
                    ThirdDeviationLineWidth,
                    ThirdDeviationLineStyle,
                    IsThirdDeviationEnabled))));
        }
    }
}

/*
 * Edits a series' line settings: colour, width, style and, for optional series, whether the line
 * is drawn at all. Colour is delegated to a child ColorToolOptionViewModel whose notifications are
 * forwarded. Width, style, the optional and enabled flags and the label are held as observable
 * properties. Two static factories choose between the required and optional forms, and both feed
 * the private constructor a SeriesLineOptionsInfo. Later, GenerateConfigurationOptionAsync uses
 * the descriptor's option type to decide which info type to rebuild.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Media;
using System.Threading.Tasks;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.WelleDor.Formatter.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing {
    public class LineOptionsToolOptionViewModel : ToolOptionViewModelBase {
        private readonly ColorToolOptionViewModel _colorToolOptionViewModel;

        private readonly ObservableProperty<int> _lineWidth;
        private readonly ObservableProperty<int> _lineStyle;

        /// <summary>
        /// The flag names are kept as constants because the computed AreLineOptionsEnabled property
        /// registers its dependencies by these names, and the same strings create the flags.
        /// </summary>
        private const string IsLineOptionalPropertyName = nameof(IsLineOptional);
        private readonly ObservableProperty<bool> _isLineOptional;
        private const string IsLineEnabledPropertyName = nameof(IsLineEnabled);
        private readonly ObservableProperty<bool> _isLineEnabled;
        /// <summary>
        /// Derived from IsLineOptional and IsLineEnabled by ComputeAreLineOptionsEnabled; it has no
        /// setter.
        /// </summary>
        private readonly ComputedProperty<bool> _areLineOptionsEnabled;

        private readonly ObservableProperty<string> _lineLabel;

        public ChartColorData LineColor {
            get { return _colorToolOptionViewModel.SelectedColorData; }
            set { _colorToolOptionViewModel.SelectedColorData = value; }
        }

        public IEnumerable<ChartColorData> ColorPalette { get { return _colorToolOptionViewModel.ColorPalette; } }

        public Color AutomaticColor {
            get { return _colorToolOptionViewModel.AutomaticColor; }
            set { _colorToolOptionViewModel.AutomaticColor = value; }
        }

        public int LineWidth {
            get { return _lineWidth.Value; }
            set { _lineWidth.Value = value; }
        }

        public int LineStyle {
            get { return _lineStyle.Value; }
            set { _lineStyle.Value = value; }
        }

        public bool IsLineOptional {
            get { return _isLineOptional.Value; }
            set { _isLineOptional.Value = value; }
        }

        public bool IsLineEnabled {
            get { return _isLineEnabled.Value; }
            set { _isLineEnabled.Value = value; }
        }

        public bool AreLineOptionsEnabled { get { return _areLineOptionsEnabled.Value; } }

        /// <summary>
        /// Only the required-series factory passes a real label into the constructor; the optional
        /// factory leaves this empty and sets the inherited Label instead.
        /// </summary>
        public string LineLabel { get { return _lineLabel.Value; } }

        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync() {

            // The descriptor decides the output shape: optional series carry IsLineEnabled in an
            // OptionalSeriesLineOptionsInfo, while required series return a SeriesLineOptionsInfo
            // without it. Both read the colour from the child view model at call time.
            if (OptionDescriptor.OptionType == ConfigurationOptionType.OptionalSeriesLineOptions) {
                return Tasks.FromResult((ConfigurationOption) new ConfigurationOption<OptionalSeriesLineOptionsInfo>(
                    OptionDescriptor,
                    new OptionalSeriesLineOptionsInfo(
                        _colorToolOptionViewModel.GenerateConfigurationOptionValue(),
                        LineWidth,
                        LineStyle,
                        IsLineEnabled)));
            }

            return Tasks.FromResult((ConfigurationOption) new ConfigurationOption<SeriesLineOptionsInfo>(
                OptionDescriptor,
                new SeriesLineOptionsInfo(
                    _colorToolOptionViewModel.GenerateConfigurationOptionValue(),
                    LineWidth,
                    LineStyle)));
        }

        public static LineOptionsToolOptionViewModel CreateRequiredSeriesViewModel(
                [UIServices]IServiceProvider services,
                ConfigurationOption<SeriesLineOptionsInfo> lineOptions,
                string valueLabel) {

            return new LineOptionsToolOptionViewModel(services, lineOptions, valueLabel);
        }

        public static LineOptionsToolOptionViewModel CreateOptionalSeriesViewModel(
                [UIServices]IServiceProvider services,
                ConfigurationOption<OptionalSeriesLineOptionsInfo> lineOptions,
                string valueLabel) {

            // The optional info is wrapped as a SeriesLineOptionsInfo option so the shared
            // constructor can read colour, width and style. That constructor does not read the
            // enabled flag, so the initializer copies it afterwards and marks the line optional,
            // replacing the constructor's defaults.
            return new LineOptionsToolOptionViewModel(services,
                                                      new ConfigurationOption<SeriesLineOptionsInfo>(lineOptions.Descriptor, lineOptions.Value),
                                                      string.Empty) {
                Label = valueLabel,
                IsLineOptional = true,
                IsLineEnabled = lineOptions.Value.IsLineEnabled
            };

        }


        private LineOptionsToolOptionViewModel([UIServices]IServiceProvider services,
                                               ConfigurationOption<SeriesLineOptionsInfo> lineOptions,
                                               string valueLabel)
            : base(services, lineOptions, valueLabel) {
            var seriesLineOptions = lineOptions.Value;

            // The colour child gets the same descriptor and no label of its own; its selected
            // colour and automatic colour are exposed here as LineColor and AutomaticColor.
            _colorToolOptionViewModel = new ColorToolOptionViewModel(services,
                new ConfigurationOption<SeriesColorInfo>(lineOptions.Descriptor, seriesLineOptions.LineColor),
                string.Empty);
            _colorToolOptionViewModel.ForwardProperty(this, src => src.SelectedColorData, () => LineColor, base.OnPropertyChanged);
            _colorToolOptionViewModel.ForwardProperty(this, src => src.AutomaticColor, () => AutomaticColor, base.OnPropertyChanged);

            _lineWidth = CreateProperty(() => LineWidth, seriesLineOptions.LineWidth);
            _lineStyle = CreateProperty(() => LineStyle, seriesLineOptions.LineStyle);
            // The defaults describe a required series, not optional and enabled, so
            // AreLineOptionsEnabled starts true; the optional factory overwrites both after
            // construction.
            _isLineOptional = CreateProperty(IsLineOptionalPropertyName, false);
            _isLineEnabled = CreateProperty(IsLineEnabledPropertyName, true);

            _areLineOptionsEnabled = ComputeProperty(() => AreLineOptionsEnabled, ComputeAreLineOptionsEnabled);
            // Registering both names ties the computed value to either flag, so it follows a
            // change such as unticking the line on an optional series.
            _areLineOptionsEnabled.AddDependency(this, IsLineEnabledPropertyName);
            _areLineOptionsEnabled.AddDependency(this, IsLineOptionalPropertyName);

            _lineLabel = CreateProperty(() => LineLabel, valueLabel);
        }

        /// <summary>
        /// A required series always has its line options enabled, while an optional one follows the
        /// enabled flag. For example, optional true with enabled false gives false, and optional
        /// false gives true whatever enabled holds.
        /// </summary>
        private bool ComputeAreLineOptionsEnabled() {
            if (!IsLineOptional) return true;
            return IsLineEnabled;
        }

    }
}

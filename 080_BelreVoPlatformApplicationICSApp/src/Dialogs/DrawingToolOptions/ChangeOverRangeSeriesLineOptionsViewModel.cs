namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using System.Collections.Generic;
    using System.Windows.Media;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
    using BelreVo.Platform.WelleDor.Formatter.Controls;

    /// <summary>
    /// Encapsulates the capability to edit <see cref="ChangeOverRangeSeriesLineOptionsInfo"/> instances within the user interface.
    /// </summary>
    public class ChangeOverRangeSeriesLineOptionsViewModel : ToolOptionViewModelBase<ChangeOverRangeSeriesLineOptionsInfo>
    {
        // backing fields
        private readonly ColorToolOptionViewModel _upColorToolOptionViewModel;
        private readonly ColorToolOptionViewModel _downColorToolOptionViewModel;
        private readonly ObservableProperty<int> _lineWidth;
        private readonly ObservableProperty<int> _lineStyle;

        /// <summary>
        /// Initializes a new instance of the <see cref="ChangeOverRangeSeriesLineOptionsViewModel" /> class.
        /// </summary>
        /// <param name="services">The services provider.</param>
        /// <param name="lineOptions">The line options.</param>
        /// <param name="valueLabel">The value label.</param>
        public ChangeOverRangeSeriesLineOptionsViewModel(
            [UIServices]
            IServiceProvider services, 
            ConfigurationOption<ChangeOverRangeSeriesLineOptionsInfo> lineOptions, 
            string valueLabel)
            : base(services, lineOptions, valueLabel)
        {
            
            // The up and down colour editors are seeded from this one snapshot of the option
            // value, so both start from the same state.
            var lineOptionsInfo = lineOptions.Value;
            // Each colour editor gets its own option that borrows this option's descriptor,
            // wrapping one colour of the pair.
            _upColorToolOptionViewModel = new ColorToolOptionViewModel(
                services,
                new ConfigurationOption<SeriesColorInfo>(lineOptions.Descriptor, lineOptionsInfo.LineUpColor),
                String.Empty);
            // Forwarding raises this view model's LineUpColor change whenever the inner editor's
            // SelectedColorData changes, so bindings on the wrapper update.
            _upColorToolOptionViewModel.ForwardProperty(this, src => src.SelectedColorData, () => LineUpColor, OnPropertyChanged);
            // The automatic up colour is forwarded the same way, because it lives only in the
            // inner editor.
            _upColorToolOptionViewModel.ForwardProperty(this, src => src.AutomaticColor, () => AutomaticUpColor, OnPropertyChanged);
            _downColorToolOptionViewModel = new ColorToolOptionViewModel(
                services,
                new ConfigurationOption<SeriesColorInfo>(lineOptions.Descriptor, lineOptionsInfo.LineDownColor),
                String.Empty);
            // The down editor gets the same forwarding as the up editor; without it, LineDownColor
            // bindings would not update.
            _downColorToolOptionViewModel.ForwardProperty(this, src => src.SelectedColorData, () => LineDownColor, OnPropertyChanged);
            _downColorToolOptionViewModel.ForwardProperty(this, src => src.AutomaticColor, () => AutomaticDownColor, OnPropertyChanged);
            

            // The property names passed here must match the public property names for change
            // notification.
            _lineWidth = CreateProperty("LineWidth", lineOptionsInfo.LineWidth);
            _lineStyle = CreateProperty("LineStyle", lineOptionsInfo.LineStyle);
        }


        /// <summary>
        /// Gets or sets the line color.
        /// </summary>
        /// <value>
        /// The line color.
        /// </value>
        public ChartColorData LineUpColor
        {
            // No colour state is stored here; reads and writes go straight to the inner editor.
            get { return _upColorToolOptionViewModel.SelectedColorData; }
            set { _upColorToolOptionViewModel.SelectedColorData = value; }
        }

        /// <summary>
        /// Gets the downward line color
        /// </summary>
        /// <value>
        /// The Line down color.
        /// </value>
        public ChartColorData LineDownColor
        {
            get { return _downColorToolOptionViewModel.SelectedColorData; }
            set { _downColorToolOptionViewModel.SelectedColorData = value; }
        }

        /// <summary>
        /// Gets the color palette.
        /// </summary>
        /// <value>
        /// The color palette.
        /// </value>
        public IEnumerable<ChartColorData> ColorPalette
        {
            // Only the up editor's palette is exposed; the down editor's palette is never read
            // here.
            get { return _upColorToolOptionViewModel.ColorPalette; }
        }

        /// <summary>
        /// Gets or sets the automatic up color.
        /// </summary>
        /// <value>
        /// The automatic up color.
        /// </value>
        public Color AutomaticUpColor
        {
            get { return _upColorToolOptionViewModel.AutomaticColor; }
            set { _upColorToolOptionViewModel.AutomaticColor = value; }
        }

        /// <summary>
        /// Gets or sets the automatic down color.
        /// </summary>
        /// <value>
        /// The automatic color.
        /// </value>
        public Color AutomaticDownColor
        {
            get { return _downColorToolOptionViewModel.AutomaticColor; }
            set { _downColorToolOptionViewModel.AutomaticColor = value; }
        }

        /// <summary>
        /// Gets or sets the width of the line.
        /// </summary>
        /// <value>
        /// The width of the line.
        /// </value>
        public int LineWidth
        {
            get
            {
                return _lineWidth.Value;
            }

            set
            {
                _lineWidth.Value = value;
            }
        }

        /// <summary>
        /// Gets the line style.
        /// </summary>
        /// <value>
        /// The line style.
        /// </value>
        public int LineStyle
        {
            get
            {
                return _lineStyle.Value;
            }

            set
            {
                _lineStyle.Value = value;
            }
        }

        /// <summary>
        /// Generates the <see cref="ConfigurationOption"/> based on the current state of this instance.
        /// </summary>
        /// <returns>A new <see cref="ConfigurationOption"/> holding a <see cref="ChangeOverRangeSeriesLineOptionsInfo"/> value.</returns>
        public override System.Threading.Tasks.Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // Argument order is up colour, down colour, width, style, and must match the info
            // constructor's parameter order.
            var option = new ConfigurationOption<ChangeOverRangeSeriesLineOptionsInfo>(OptionDescriptor, new ChangeOverRangeSeriesLineOptionsInfo(
                _upColorToolOptionViewModel.GenerateConfigurationOptionValue(), 
                _downColorToolOptionViewModel.GenerateConfigurationOptionValue(), 
                LineWidth,
                LineStyle));
            // The option is built synchronously and wrapped in a completed task to satisfy the
            // async override.
            return System.Threading.Tasks.Task.FromResult<ConfigurationOption>(option);
        }
    }
}

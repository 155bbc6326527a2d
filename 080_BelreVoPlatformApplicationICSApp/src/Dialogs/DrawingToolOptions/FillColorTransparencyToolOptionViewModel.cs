namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using System.Collections.Generic;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using BelreVo.Platform.WelleDor.Formatter.Controls;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;

    /// <summary>
    /// View model corresponding to the drawing tools fill opacity options interaction logic.
    /// </summary>
    public class FillColorTransparencyToolOptionViewModel : ToolOptionViewModelBase<SeriesFillColorTransparencyOptionsInfo>
    {
        #region Members

        /// <summary>
        /// Backing field for <see cref="FillColorToolOptionViewModel"/>.
        /// </summary>
        private readonly FillColorToolOptionViewModel _fillColorToolOptionViewModel;

        /// <summary>
        /// Backing field for <see cref="FillTransparencyLevelsCollection"/>.
        /// </summary>
        private readonly ObservableCollectionProperty<double> _fillTransparencyLevelsCollection;

        /// <summary>
        /// Backing field for <see cref="SelectedTransparencyLevel"/>.
        /// </summary>
        private readonly ObservableProperty<double> _selectedTransparencyLevel;

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="FillColorTransparencyToolOptionViewModel"/> class.
        /// </summary>
        /// <param name="services">The service provider.</param>
        /// <param name="fillOptions">The fill configuration option descriptor.</param>
        /// <param name="valueLabel">Value label to be displayed.</param>
        public FillColorTransparencyToolOptionViewModel(
            [UIServicesAttribute]
            IServiceProvider services,
            ConfigurationOption<SeriesFillColorTransparencyOptionsInfo> fillOptions,
            string valueLabel)
            : base(services, fillOptions, valueLabel)
        {
            // Wraps a fill colour view model, so the same colour and checkbox rules apply inside
            // the transparency dialog.
            var rawValue = fillOptions.Value;

            this._fillColorToolOptionViewModel = new FillColorToolOptionViewModel(services, new ConfigurationOption<SeriesFillColorInfo>(fillOptions.Descriptor, rawValue.FillColorInfo), string.Empty);
            // Forwarding raises this view model's property changes when the inner colour or
            // checkbox changes, so bindings on these pass-through properties update.
            this._fillColorToolOptionViewModel.ForwardProperty<FillColorToolOptionViewModel, FillColorTransparencyToolOptionViewModel, ChartColorData, ChartColorData>(this, src => src.SelectedColor, vm => vm.SelectedColor, this.OnPropertyChanged);
            this._fillColorToolOptionViewModel.ForwardProperty<FillColorToolOptionViewModel, FillColorTransparencyToolOptionViewModel, bool, bool>(this, src => src.IsColorEnabled, vm => vm.IsColorEnabled, this.OnPropertyChanged);

            // Offers 0.0 to 1.0 in 10% steps, eleven values in all.
            this._fillTransparencyLevelsCollection = this.CreateCollection<double>("FillTransparencyLevelsCollection", GetFillTransparencyLevels());

            // Transparency is stored as a percentage but shown as a fraction; 30 becomes 0.3. A
            // stored value off the 10% grid matches no list entry.
            var selectedTransparencyLevel = rawValue.TransparencyPercentage / 100d;
            this._selectedTransparencyLevel = this.CreateProperty<double>("SelectedTransparencyLevel", selectedTransparencyLevel);
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is color enabled.
        /// </summary>
        /// <value><c>true</c> if this instance is color enabled; otherwise, <c>false</c>.</value>
        public bool IsColorEnabled
        {
            get
            {
                // Reads and writes go to the inner view model, so turning fill off here also
                // clears the selected colour.
                return this._fillColorToolOptionViewModel.IsColorEnabled;
            }

            set
            {
                this._fillColorToolOptionViewModel.IsColorEnabled = value;
            }
        }

        /// <summary>
        /// Gets the color palette to be displayed in the options.
        /// </summary>
        public IEnumerable<ChartColorData> ColorPalette
        {
            get
            {
                return this._fillColorToolOptionViewModel.ColorPalette;
            }
        }

        /// <summary>
        /// Gets a value indicating whether to allow automatic color options.
        /// </summary>
        /// <value>
        ///   <c>true</c> if to allow automatic color options; otherwise, <c>false</c>.
        /// </value>
        public bool AllowAutomaticColor
        {
            get
            {
                return this._fillColorToolOptionViewModel.AllowAutomaticColor;
            }
        }

        /// <summary>
        /// Gets or sets the selected color.
        /// </summary>
        /// <value>The selected color.</value>
        public ChartColorData SelectedColor
        {
            get
            {
                return this._fillColorToolOptionViewModel.SelectedColor;
            }

            set
            {
                this._fillColorToolOptionViewModel.SelectedColor = value;
            }
        }

        /// <summary>
        /// Gets the list of fill transparency levels which is contained within this view model
        /// </summary>
        public IList<double> FillTransparencyLevelsCollection
        {
            get
            {
                return this._fillTransparencyLevelsCollection;
            }

            private set
            {
                this._fillTransparencyLevelsCollection.Reset(value);
            }
        }

        /// <summary>
        /// Gets or sets the selected transparency level of fill.
        /// </summary>
        /// <value>The selected transparency level of fill.</value>
        public double SelectedTransparencyLevel
        {
            get
            {
                return this._selectedTransparencyLevel.Value;
            }

            set
            {
                this._selectedTransparencyLevel.Value = value;
            }
        }

        /// <summary>
        /// Generates the configuration option of the configuration option view model as a <see cref="ConfigurationOption"/>.
        /// </summary>
        /// <returns>The configuration option view model as a <see cref="System.Threading.Tasks.Task{ConfigurationOption}"/>.</returns>
        public override System.Threading.Tasks.Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // Turns the fraction back into a percentage; 0.3 is saved as 30. The colour part
            // throws under the same rule as the inner view model, fill on with no colour.
            return Tasks.FromResult((ConfigurationOption)new ConfigurationOption<SeriesFillColorTransparencyOptionsInfo>(this.OptionDescriptor, new SeriesFillColorTransparencyOptionsInfo(this._fillColorToolOptionViewModel.GenerateConfigurationOptionValue(), this.SelectedTransparencyLevel * 100)));
        }

        /// <summary>
        /// Gets the fill transparency levels.
        /// </summary>
        /// <returns>An <see cref="IEnumerable{Double}"/>.</returns>
        private static IEnumerable<double> GetFillTransparencyLevels()
        {
            // Counts whole numbers and divides afterwards, which gives exact tenths such as 0.3;
            // adding 0.1 again and again would build up rounding error.
            for (int i = 0, count = 100; i <= count; i++)
            {
                if (i % 10 == 0)
                {
                    yield return i / 100.0;
                }
            }
        }
    }
}

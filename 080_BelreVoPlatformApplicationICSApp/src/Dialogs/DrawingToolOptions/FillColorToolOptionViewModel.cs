namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading.Tasks;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using BelreVo.Platform.WelleDor.Formatter.Controls;
    using BelreVo.Platform.WelleDor.Formatter.Controls.Extensions;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
    using BelreVo.Platform.Application.ICS.General;

    /// <summary>
    /// View model corresponding to the drawing tools fill color options interaction logic.
    /// </summary>
    public class FillColorToolOptionViewModel : ToolOptionViewModelBase<SeriesFillColorInfo>
    {
        #region ObservableProperties

        /// <summary>
        /// Backing field for <see cref="SelectedColor"/>.
        /// </summary>
        private readonly ObservableProperty<ChartColorData> _selectedColor;

        /// <summary>
        /// Backing field for <see cref="ColorPalette"/>.
        /// </summary>
        private readonly List<ChartColorData> _colorPalette;

        /// <summary>
        /// Backing field for <see cref="IsColorEnabled"/>.
        /// </summary>
        private readonly ObservableProperty<bool> _isColorEnabled;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="FillColorToolOptionViewModel"/> class.
        /// </summary>
        /// <param name="services">The service provider.</param>
        /// <param name="option">The configuration option descriptor.</param>
        /// <param name="valueLabel">to display before option value in ui</param>
        public FillColorToolOptionViewModel(
            [UIServicesAttribute]
            IServiceProvider services,
            ConfigurationOption<SeriesFillColorInfo> option,
            string valueLabel)
            : base(services, option, valueLabel)
        {
            // The palette comes from the chart behind the wrapper service; a missing wrapper
            // throws here, while the view model is being built.
            var fdsChart = services.GetServiceOrThrow<IChartWrapper>().GetUnderlyingChartObject();
            this._colorPalette = fdsChart.GetSeriesColorPalette().ToList();

            // The checkbox state comes from the stored option and is set before the colour,
            // because the SelectedColor setter reads it.
            this._isColorEnabled = this.CreateProperty<bool>("IsColorEnabled", option.Value.FillEnabled);

            // A disabled fill starts with no colour even when the stored option holds one, so the
            // palette shows no selection.
            if (option.Value.FillEnabled)
            {
                this._selectedColor = this.CreateProperty<ChartColorData>("SelectedColor", this.TransformOptionValue(option.Value));
            }
            else
            {
                this._selectedColor = this.CreateProperty<ChartColorData>("SelectedColor", (ChartColorData)null);
            }
        }

        #endregion

        /// <summary>
        /// Gets or sets the selected color.
        /// </summary>
        /// <value>The selected color.</value>
        public ChartColorData SelectedColor
        {
            get
            {
                return this._selectedColor.Value;
            }

            set
            {
                // Keeps the checkbox and the colour in step: a colour means fill on, no colour
                // means fill off. The checks on the current value stop the two setters from
                // calling each other without end.
                this._selectedColor.Value = value;

                // If our color becomes null and our check-box is still checked, let's set the check-box to unchecked.
                if (value == null && this.IsColorEnabled)
                {
                    this.IsColorEnabled = false;
                }
                else if (value != null && !this.IsColorEnabled)
                {
                    this.IsColorEnabled = true;
                }
            }
        }

        /// <summary>
        /// Gets the color palette.
        /// </summary>
        /// <value>The color palette.</value>
        public IEnumerable<ChartColorData> ColorPalette
        {
            get
            {
                return this._colorPalette;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [is color enabled].
        /// </summary>
        /// <value><c>true</c> if [is color enabled]; otherwise, <c>false</c>.</value>
        public bool IsColorEnabled
        {
            get
            {
                return this._isColorEnabled.Value;
            }

            set
            {
                // Turning fill on leaves the colour null until the user picks one; generating the
                // option in that state throws.
                this._isColorEnabled.Value = value;

                // Whenever our checkbox is unchecked, the color palette must not keep a selected item.
                if (!value && this.SelectedColor != null)
                {
                    this.SelectedColor = null;
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether automatic color options are allowed.
        /// </summary>
        /// <value>
        ///   <c>true</c> if automatic color options are allowed; otherwise, <c>false</c>.
        /// </value>
        public bool AllowAutomaticColor
        {
            get
            {
                // Always false, so the palette offers no automatic colour choice.
                return false;
            }
        }

        /// <summary>
        /// Generates the configuration option of the configuration option view model as a <see cref="ConfigurationOption"/>.
        /// </summary>
        /// <returns>The configuration option view model as a <see cref="System.Threading.Tasks.Task{IConfigurationOption}"/>.</returns>
        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // Throws when fill is enabled but no colour is selected, so the dialog must not
            // generate options in that state.
            return Tasks.FromResult((ConfigurationOption)new ConfigurationOption<SeriesFillColorInfo>(this.OptionDescriptor, this.TransformChartColorDataIntoOptionValue(this.SelectedColor)));
        }

        /// <summary>
        /// Generates the strongly typed drawing tool option view model configuration option value.
        /// </summary>
        /// <returns>A <see cref="SeriesFillColorInfo"/></returns>
        public SeriesFillColorInfo GenerateConfigurationOptionValue()
        {
            return this.TransformChartColorDataIntoOptionValue(this.SelectedColor);
        }

        /// <summary>
        /// Transforms the configuration option value into a chart color data class.
        /// </summary>
        /// <param name="seriesFillColorInfo">Color info to be converted to <see cref="ChartColorData"/>.</param>
        /// <returns>Value of the configuration option transformed as a <see cref="ChartColorData"/> object.</returns>
        private ChartColorData TransformOptionValue(SeriesFillColorInfo seriesFillColorInfo)
        {
            Contract.Requires(seriesFillColorInfo != null);

            // Converts the stored colour into palette colour data; used only when the stored fill
            // is enabled.
            var chartColorData = seriesFillColorInfo.FillColor.AsDefinedChartColor();

            return chartColorData;
        }

        /// <summary>
        /// Transforms the chart color data into a configuration option value.
        /// </summary>
        /// <param name="colorData">The color data.</param>
        /// <returns>A <see cref="SeriesFillColorInfo"/> object representing the fill color options.</returns>
        /// <exception cref="System.ArgumentNullException">Thrown when the fill is enabled, but no SelectedColor is specified.</exception>
        private SeriesFillColorInfo TransformChartColorDataIntoOptionValue(ChartColorData colorData)
        {
            // A disabled fill ignores any colour passed in and always gives the disabled value.
            if (this.IsColorEnabled)
            {
                if (colorData == null)
                {
                    throw new ArgumentNullException("colorData", "Color data cannot be null when IsColorEnabled is true.");
                }

                return SeriesFillColorInfo.CreateFromColor(colorData.Color);
            }
            else
            {
                return SeriesFillColorInfo.CreateFromDisabled();
            }
        }
    }
}

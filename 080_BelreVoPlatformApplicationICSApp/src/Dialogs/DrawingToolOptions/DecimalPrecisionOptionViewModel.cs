namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

    /// <summary>
    /// Encapsulates the capability to edit <see cref="DecimalPrecision"/> instances within the user interface.
    /// </summary>
    public class DecimalPrecisionOptionViewModel : ToolOptionViewModelBase<DecimalPrecision>
    {
        /// <summary>
        /// Precision is held as an observable property so that changing the selection raises change
        /// notification.
        /// </summary>
        private readonly ObservableProperty<DecimalPrecision> _selectedPrecision;

        /// <summary>
        /// Initializes a new instance of the <see cref="DecimalPrecisionOptionViewModel" /> class.
        /// </summary>
        /// <param name="services">The services.</param>
        /// <param name="option">The initial option configuration.</param>
        /// <param name="displayLabel">The display label.</param>
        public DecimalPrecisionOptionViewModel([UIServices]IServiceProvider services, ConfigurationOption<DecimalPrecision> option, string displayLabel)
            : base(services, option, displayLabel)
        {
            // The selection starts from the option's current value, so an unchanged dialog gives
            // back the same precision.
            _selectedPrecision = CreateProperty("SelectedPrecision", option.Value);
        }

        /// <summary>
        /// Gets or sets the selected precision.
        /// </summary>
        /// <value>
        /// The selected precision.
        /// </value>
        public DecimalPrecision SelectedPrecision
        {
            get { return _selectedPrecision.Value; }
            set { _selectedPrecision.Value = value; }
        }

        /// <summary>
        /// Generates the <see cref="ConfigurationOption"/> based on the currently selected precision.
        /// </summary>
        public override System.Threading.Tasks.Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // The original descriptor is reused, so only the value differs from the option the
            // editor was built with.
            var option = new ConfigurationOption<DecimalPrecision>(OptionDescriptor, SelectedPrecision);
            return System.Threading.Tasks.Task.FromResult<ConfigurationOption>(option);
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
    using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

    /// <summary>
    /// View model responsible for rendering <see cref="Model.Drawings.FibonacciLabels"/> options in <see cref="FibonacciLabelOptionView"/> control.
    /// </summary>
    public class FibonacciLabelOptionViewModel : ToolOptionViewModelBase<FibonacciLabels>
    {
        /// <summary>
        /// Observable property to store the currently selected <see cref="FibonacciLabels"/>.
        /// </summary>
        private readonly ObservableProperty<FibonacciLabels> _selectedFibonacciLabel;

        /// <summary>
        /// Sorted set to store the <see cref="FibonacciLabels"/>.
        /// </summary>
        private readonly SortedSet<FibonacciLabels> _fibonacciLabels;

        /// <summary>
        /// Observable property to store the currently control label.
        /// </summary>
        private readonly ObservableProperty<string> _controlLabel;
        /// <summary>
        /// Gets or sets the currently selected Fibonacci label.
        /// </summary>
        public FibonacciLabels SelectedFibonacciLabel
        {
            get
            {
                return this._selectedFibonacciLabel.Value;
            }

            set
            {
                this._selectedFibonacciLabel.Value = value;
            }
        }

        /// <summary>
        /// Gets a collection of available <see cref="FibonacciLabels"/> types.
        /// </summary>
        public IEnumerable<FibonacciLabels> FibonacciLabels
        {
            get
            {
                return this._fibonacciLabels;
            }
        }

        /// <summary>
        /// Generates configuration option having details about the selected <see cref="FibonacciLabels"/>.
        /// </summary>
        /// <returns>A task containing the specific configuration option.</returns>
        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // The value is already known, so the task is completed immediately and carries the
            // current selection under the same descriptor.
            return Tasks.FromResult<ConfigurationOption>(new ConfigurationOption<FibonacciLabels>(
                this.OptionDescriptor,
                this.SelectedFibonacciLabel));
        }

        /// <summary>
        /// Gets control label option that needs to displayed along with options.
        /// </summary>
        public string ControlLabel
        {
            get { return this._controlLabel.Value; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FibonacciLabelOptionViewModel"/> class.
        /// </summary>
        /// <param name="services">The set of services.</param>
        /// <param name="option">The configuration option specific to the Fibonacci label option.</param>
        /// <param name="displayLabel">Label to be displayed for specific option.</param>
        public FibonacciLabelOptionViewModel([UIServices]IServiceProvider services, ConfigurationOption<FibonacciLabels> option, string displayLabel)
            : base(services, option, string.Empty)
        {
            // The option's current value becomes the initial selection even if it is not among the
            // labels offered for display.
            FibonacciLabels selectedFibonacciLabel = option.Value;
            this._selectedFibonacciLabel = this.CreateProperty(nameof(this.SelectedFibonacciLabel), selectedFibonacciLabel);
            // The sorted set orders labels by their underlying enum value and drops duplicate
            // values, so enum aliases appear only once.
            this._fibonacciLabels = new SortedSet<FibonacciLabels>(this.CreateAvailableFibonacciLabels());
            // The display label is kept here while an empty label goes to the base constructor, so
            // the view shows this label itself.
            this._controlLabel = this.CreateProperty(nameof(this.ControlLabel), displayLabel);
        }

        /// <summary>
        /// Creates available <see cref="FibonacciLabels"/> that needs to be displayed as options in combo box.
        /// </summary>
        /// <returns>All available <see cref="FibonacciLabels"/> in system preferences.</returns>
        private IEnumerable<FibonacciLabels> CreateAvailableFibonacciLabels()
        {
            // Every enum value is checked, and only values that have a display description are
            // offered in the combo box.
            foreach (var fibonacciLabel in ((FibonacciLabels[])Enum.GetValues(typeof(FibonacciLabels))))
            {
                // The description text is only a required output argument; just whether one exists
                // is used.
                string description = string.Empty;
                if (fibonacciLabel.TryGetDisplayDescription(out description))
                {
                    yield return fibonacciLabel;
                }
            }
        }
    }
}

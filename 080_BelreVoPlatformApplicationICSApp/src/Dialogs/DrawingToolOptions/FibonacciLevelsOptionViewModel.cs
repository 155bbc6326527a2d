namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows.Input;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Extensions;
    using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.General.Composition;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
    using GalaSoft.MvvmLight.Command;

    /// <summary>
    /// View model for editing a tool's Fibonacci levels. Levels are stored as fractions (0.5 means
    /// 50%) and kept in ascending order without near-duplicates by the enter handler.
    /// </summary>
    public class FibonacciLevelsOptionViewModel : ToolOptionViewModelBase<FibonacciLevels>
    {
        #region ObservableProperties

        /// <summary>
        /// Backing field for <see cref="FibonacciLevelsCollection"/>.
        /// </summary>
        private ObservableCollectionProperty<double> _fibonacciLevelsCollection;

        /// <summary>
        /// Backing field for <see cref="NewFibonacciLevelValue"/>.
        /// </summary>
        private readonly ObservableProperty<string> _value;

        /// <summary>
        /// Backing field for <see cref="SelectedFibonacciLevelIndex"/>.
        /// </summary>
        private readonly ObservableProperty<int> _selectedFibonacciLevelIndex;

        /// <summary>
        /// Backing field for <see cref="FibonacciLevelDataType"/>.
        /// </summary>
        private readonly ObservableProperty<DataType> _type;

        /// <summary>
        /// Backing field for <see cref="ControlLabel"/>.
        /// </summary>
        private readonly ObservableProperty<string> _controlLabel;

        #endregion

        #region Members

        /// <summary>
        /// The drawing tool type the fibonacci levels belong to.
        /// </summary>
        private DrawingTools _drawingToolType;

        #endregion

        #region Commands

        /// <summary>
        /// Backing field for <see cref="DeleteValueCommand"/>.
        /// </summary>
        private readonly RelayCommand<double> _deleteValueCommand;

        /// <summary>
        /// Backing field for <see cref="EnterValueCommand"/>.
        /// </summary>
        private readonly RelayCommand<string> _enterValueCommand;

        /// <summary>
        /// Backing field for <see cref="ResetValueCommand"/>.
        /// </summary>
        private readonly RelayCommand _resetValueCommand;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="FibonacciLevelsOptionViewModel"/> class.
        /// </summary>
        /// <param name="services">The service provider.</param>
        /// <param name="option">The configuration option descriptor.</param>
        /// <param name="displayLabel">The label to display with this option in the UI.</param>
        public FibonacciLevelsOptionViewModel(
            [UIServicesAttribute]
            IServiceProvider services,
            ConfigurationOption<FibonacciLevels> option,
            string displayLabel)
            : base(services, option, string.Empty)
        {
            // Starts from the option's current levels; the collection is edited in place
            // afterwards and read back when the option is generated.
            this._fibonacciLevelsCollection = this.CreateCollection<double>("FibonacciLevelsCollection", option.Value.Levels);
            this._value = this.CreateProperty<string>("NewFibonacciLevelValue", string.Empty);
            this._type = this.CreateProperty<DataType>("FibonacciLevelDataType", DataType.Float);
            // Starts at -1 so no default level is shown as picked; the setter never stores a
            // value, so the index stays -1.
            this._selectedFibonacciLevelIndex = this.CreateProperty<int>("SelectedFibonacciLevelIndex", -1);
            this._controlLabel = this.CreateProperty<string>("ControlLabel", displayLabel);
            this._drawingToolType = option.Descriptor.ToolType;

            this._deleteValueCommand = new RelayCommand<double>(this.DeleteValueCommandHandler);
            this._enterValueCommand = new RelayCommand<string>(this.EnterValueCommandHandler);
            this._resetValueCommand = new RelayCommand(this.ResetValueCommandHandler);
        }

        #endregion

        /// <summary>
        /// Gets the list of fibonacci levels which is contained within this view
        /// model
        /// </summary>
        public IList<double> FibonacciLevelsCollection
        {
            get
            {
                return this._fibonacciLevelsCollection;
            }

            private set
            {
                this._fibonacciLevelsCollection.Reset(value);
            }
        }

        /// <summary>
        /// Gets or sets the new fibonacci level value
        /// </summary>
        public string NewFibonacciLevelValue
        {
            get
            {
                return this._value.Value;
            }

            set
            {
                this._value.Value = value;
            }
        }

        /// <summary>
        /// Gets or sets the index of the currently selected fibonacci level
        /// </summary>
        public int SelectedFibonacciLevelIndex
        {
            get
            {
                return this._selectedFibonacciLevelIndex.Value;
            }

            set
            {
                // Picking a default level does not select it: the chosen text is entered as a new
                // level, the same as typing it. Indexes outside the default list are ignored.
                if (value >= 0 && value <= DefaultFibonacciLevels.Count - 1)
                {
                    var clickedItem = this.DefaultFibonacciLevels[value];
                    this.EnterValueCommandHandler(clickedItem);
                }
            }
        }

        /// <summary>
        /// Gets the data type of the elements within the fibonacci level collection
        /// </summary>
        public DataType FibonacciLevelDataType
        {
            get
            {
                return this._type.Value;
            }
        }

        /// <summary>
        /// Gets the control label.
        /// </summary>
        /// <value>
        /// The control label.
        /// </value>
        public string ControlLabel
        {
            get
            {
                return this._controlLabel.Value;
            }
        }

        /// <summary>
        /// Delete drawing value command executed when the user inputs the delete command
        /// </summary>
        public ICommand DeleteValueCommand
        {
            get
            {
                return this._deleteValueCommand;
            }
        }

        /// <summary>
        /// Enter drawing value command, executed when the user inputs the enter key command.
        /// </summary>
        public ICommand EnterValueCommand
        {
            get
            {
                return this._enterValueCommand;
            }
        }

        /// <summary>
        /// Reset the fibonacci levels to the default value.
        /// </summary>
        public ICommand ResetValueCommand
        {
            get
            {
                return this._resetValueCommand;
            }
        }

        /// <summary>
        /// Gets the list of default Fibonacci Levels.
        /// </summary>
        public IList<string> DefaultFibonacciLevels
        {
            get
            {
                // The defaults shown are always those of the retracement tool, whatever the tool
                // type is. Each is formatted with "P2", so 0.618 shows as the text for 61.80
                // followed by a percent sign in the current culture.
                return FibonacciLevels.DefaultFibonacciLevelsPerTool[DrawingTools.FibonacciRetracements].Select(fib => fib.ToString("P2")).ToList();
            }
        }

        /// <summary>
        /// Generates the drawing tool option view model configuration option.
        /// </summary>
        /// <returns>The configuration option view model as a base configuration option.</returns>
        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // Builds the option from the edited collection, so deletions, additions and resets all
            // reach the configuration.
            return Tasks.FromResult((ConfigurationOption)new ConfigurationOption<FibonacciLevels>(this.OptionDescriptor, new FibonacciLevels(this.FibonacciLevelsCollection)));
        }

        /// <summary>
        /// Executes the delete value command handler for deleting an individual fib level
        /// </summary>
        /// <param name="value">The value that label to the item to be deleted.</param>
        private void DeleteValueCommandHandler(double value)
        {
            // Removes by exact double equality, so the value passed in must be the stored level
            // itself, not a re-parsed or rounded copy of it.
            this._fibonacciLevelsCollection.Remove(value);
        }

        /// <summary>
        /// Executes the enter value command handler for entering a new fib level value
        /// </summary>
        /// <param name="value">The value obtained from the textbox input control.</param>
        private void EnterValueCommandHandler(string value)
        {
            // The textbox text and the formatted default levels are both passed in here, so both
            // must be non-null.
            Contract.Requires(value != null);

            // Replacing the percent sign with a space lets "P2" text and typed percentages such as
            // "38.2%" parse the same way.
            value = value.Replace('%', ' ');

            double parsedFibonacciValue;
            // Text that does not parse only clears the input box; the collection stays unchanged.
            if (double.TryParse(value, out parsedFibonacciValue))
            {
                // Input is read as a percentage, so typing 61.8 stores 0.618.
                double valueAsPercent = parsedFibonacciValue / 100;

                // Levels that are almost equal count as duplicates, so picking a default already
                // in the list, or typing 61.80 when 0.618 exists, adds nothing.
                if (this._fibonacciLevelsCollection.Any(fibonacciLevel => fibonacciLevel.AlmostEqual(valueAsPercent)))
                {
                    this.NewFibonacciLevelValue = string.Empty;
                    return;
                }

                this._fibonacciLevelsCollection.Add(valueAsPercent);
                // Re-sorting after every add keeps the list ascending; adding 0.5 to [0.382,
                // 0.618] gives [0.382, 0.5, 0.618].
                this.FibonacciLevelsCollection = this._fibonacciLevelsCollection.OrderBy(dbl => dbl).ToList();
            }

            this.NewFibonacciLevelValue = string.Empty;
        }

        /// <summary>
        /// Resets the fibonacci levels to the default values based of the drawing tool type
        /// </summary>
        /// <remarks>This is designed to reset the fibonacci level for the user and does not reset the setting to the default settings</remarks>
        private void ResetValueCommandHandler()
        {
            IEnumerable<double> defaultFibValue = null;

            // Uses the defaults for this tool's own type. A type with no defaults leaves the
            // levels as they are.
            if (FibonacciLevels.DefaultFibonacciLevelsPerTool.TryGetValue(this._drawingToolType, out defaultFibValue))
            {
                this.FibonacciLevelsCollection = defaultFibValue.ToList();
            }
        }
    }
}

using System;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    /// View model for data value tool option. This can present either
    /// text or date data depending on the configured options.
    /// </summary>
    public class DataValueToolOptionViewModel : ToolOptionViewModelBase
    {
        /// <summary>
        /// Value that's selected by tool option.
        /// </summary>
        private readonly ObservableProperty<object> _value;

        /// <summary>
        /// Field data type with which the control is initialized.
        /// </summary>
        private readonly ObservableProperty<DataType> _type;

        /// <summary>
        /// Property to expose selected value.
        /// </summary>
        public object Value
        {
            get
            {
                return _value.Value;
            }

            set
            {
                _value.Value = value;
            }
        }

        /// <summary>
        /// Property to expose user selected type.
        /// </summary>
        public DataType Type
        {
            get
            {
                return _type.Value;
            }

            set
            {
                _type.Value = value;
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
            // Facilitate transform of relative date in time for date time typed options.
            // This ensures that every time the user draws the option, the relative date gets resolved
            // to absolute datetime.
            var optionValueTask = GenerationOptionValueAsync();

            // The option is built on the UI thread only after the value task completes; a faulted
            // or cancelled value task skips the continuation.
            return Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(
                    optionValueTask,
                    optionValue => new ConfigurationOption<DataPointComponent>(OptionDescriptor, optionValue) as ConfigurationOption,
                    TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Generates a configuration option based on the state of the view model.
        /// </summary>
        /// <returns>Returns newly generated number configuration option task.</returns>
        public Task<DataPointComponent> GenerationOptionValueAsync()
        {
            switch (Type)
            {
                case DataType.Date:
                case DataType.DateTime:
                    {
                        // Date types expect Value to hold the DateWidgetViewModel set up in
                        // TransformDateValue; any other object makes this cast throw.
                        var relativeDate = ((DateWidgetViewModel)Value).GetUserSelectedDateTime();

                        // NA needs no resolution and is returned at once as an NA date component.
                        if (relativeDate == ContextRelativeDate.Na)
                        {
                            return Tasks.FromResult<DataPointComponent>(
                                DataPointComponentFactory.CreateDataPointComponent(
                                    NA.NAFromT<DateTime>(),
                                    Type));
                        }

                        var resolutionService = Services.GetServiceOrThrow<IDateResolutionService>();
                        var coordinator = Services.GetServiceOrThrow<ICoordinator>();
                        // A relative date is resolved at each generation, so every new drawing
                        // gets the absolute time current when it is drawn.
                        var task = resolutionService.ResolveToAbsoluteDateTimeAsync(relativeDate);
                        return coordinator.ContinueOnUI<DateTime, DataPointComponent>(
                                task,
                                (DateTime date) => DataPointComponentFactory.CreateDataPointComponent(
                                                        date,
                                                        Type),
                                TaskContinuationOptions.OnlyOnRanToCompletion);
                    }

                case DataType.Float:
                    // Numbers and text are converted straight from the edited value; how NA or
                    // text that won't convert comes out rests on NaConvert.
                    return Tasks.FromResult<DataPointComponent>(
                        DataPointComponentFactory.CreateDataPointComponent(
                            NaConvert.Convert<double>(Value),
                            Type));
                case DataType.Int:
                    return Tasks.FromResult<DataPointComponent>(
                        DataPointComponentFactory.CreateDataPointComponent(
                            NaConvert.Convert<long>(Value),
                            Type));

                case DataType.String:
                    return Tasks.FromResult<DataPointComponent>(
                        DataPointComponentFactory.CreateDataPointComponent(
                            NaConvert.Convert<string>(Value),
                            Type));

                default:
                    throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="services">Model and UI service provider.</param>
        /// <param name="option">Data value option.</param>
        /// <param name="valueLabel">Label to associate with the configured value.</param>
        public DataValueToolOptionViewModel(
            [UIServices] IServiceProvider services,
            ConfigurationOption<DataPointComponent> option,
            string valueLabel)
            : base(services, option, valueLabel)
        {
            var dataValue = option.Value;
            _value = CreateProperty("Value", TransformDataValue(dataValue));
            // Type is fixed from the original option value and decides which branch generation
            // later takes.
            _type = CreateProperty("Type", dataValue.Type);

            // If no label is provided, generate it from the data type.
            if (string.IsNullOrEmpty(valueLabel))
            {
                var type = dataValue.Type;
                Label = GenerateValueLabelFromDataType(type);
            }
        }

        /// <summary>
        /// Generates value label from DataType.
        /// </summary>
        /// <param name="dataType">Data type from which to generate label.</param>
        /// <returns>Returns string value label.</returns>
        private string GenerateValueLabelFromDataType(DataType dataType)
        {
            switch (dataType)
            {
                case DataType.DateTime:
                case DataType.Date:
                    return "Date";

                case DataType.Float:
                case DataType.Int:
                case DataType.String:
                    return "Value";

                default:
                    throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Transforms the specified drawing point into a fully qualified and UI editable view model.
        /// </summary>
        /// <param name="dataValue">Specifies an instance of drawing data value to transform.</param>
        /// <returns>Returns a transformed representation of the underlying value.</returns>
        private object TransformDataValue(DataPointComponent dataValue)
        {
            Contract.Requires(dataValue != null);

            switch (dataValue.Type)
            {
                case DataType.DateTime:
                case DataType.Date:
                    return TransformDateValue(dataValue);

                case DataType.Float:
                case DataType.Int:
                case DataType.String:
                    return dataValue.Value;

                default:
                    throw new NotSupportedException();                                                                            
            }
        }

        /// <summary>
        /// Transforms the specified drawing point into a textual representation of the underlying
        /// date drawing value.
        /// </summary>
        /// <param name="dataValue">The drawing value to transform.</param>
        /// <returns>Returns textual date representation.</returns>
        private DateWidgetViewModel TransformDateValue(DataPointComponent dataValue)
        {
            Contract.Requires(dataValue != null);
            Contract.Requires(dataValue.Type == DataType.Date || dataValue.Type == DataType.DateTime);

            // An NA date skips time handling and becomes the NA relative date.
            var date = NaConvert.Convert<DateTime>(dataValue.Value);
            ContextRelativeDate relativedate;

            var supportsFixedTime = dataValue.Type == DataType.DateTime;
            var useFixedTime = false;
            if (date == NA.Val)
            {
                relativedate = ContextRelativeDate.Na;
            }
            else
            {
                TimeSpan? timeOfDay = null;
                // Only DateTime keeps the time of day and turns fixed time on; Date carries no
                // time.
                if (supportsFixedTime)
                {
                    timeOfDay = date.TimeOfDay;
                    useFixedTime = true;
                }

                relativedate = new ContextRelativeDate(date, timeOfDay);
            }

            // Date shows a blank frequency and DateTime shows seconds; fixed time can never be
            // switched off by the user.
            return new DateWidgetViewModel(
                Enumerable.Empty<ContextRelativeDate>(),
                relativedate,
                supportsFixedTime ? FrequencySetting.Seconds : FrequencySetting.Blank,
                Services)
            {
                UseFixedTime = useFixedTime,
                SupportsFixedTimeOverride = supportsFixedTime,
                CanDisableFixedTime = false
            };
        }
    }
}

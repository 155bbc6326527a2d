/*
 * Presents a two-component data point option as a pair of child editors, one for X and one for Y.
 * Each child is built from the matching component of the incoming DataPointWithDataTypes and
 * labelled "X:" or "Y:". The X and Y properties read and write through to those children. The
 * constructor links each child's Value and Type to the outer properties through ForwardProperty,
 * so changes raised by a child reach this view model's listeners. When asked for the option, it
 * starts generation on both children, waits for both, and builds a new DataPointWithDataTypes from
 * their results under this option's descriptor.
 */
using System;
using System.Linq.Expressions;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing {
    public class DataPointToolOptionViewModel : ToolOptionViewModelBase {

        public string XLabel { get { return _xDataValueViewModel.Label; } }
        public object XDataValue {
            get { return _xDataValueViewModel.Value; }
            set { _xDataValueViewModel.Value = value; }
        }

        // ReSharper disable once MemberCanBeMadeStatic.Global
        public DataType XDataType { get { return _xDataValueViewModel.Type; } }

        public string YLabel { get { return _yDataValueViewModel.Label; } }
        public object YDataValue {
            get { return _yDataValueViewModel.Value; }
            set { _yDataValueViewModel.Value = value; }
        }

        // ReSharper disable once MemberCanBeMadeStatic.Global
        public DataType YDataType { get { return _yDataValueViewModel.Type; } }

        /// <summary>
        /// Both children share the parent option's descriptor and are created once in the
        /// constructor; they hold the X and Y state, and this class keeps no other fields.
        /// </summary>
        private readonly DataValueToolOptionViewModel _xDataValueViewModel;
        private readonly DataValueToolOptionViewModel _yDataValueViewModel;


        // ReSharper disable once UnusedMember.Global
        public DataPointToolOptionViewModel([UIServices] IServiceProvider services,
                                            ConfigurationOption<DataPointWithDataTypes> option,
                                            string valueLabel)
            : base(services, option, valueLabel) {

            // The child option is rebuilt from the parent's descriptor and only the X component of
            // the value, so this child edits just that component; the Y child below mirrors it.
            _xDataValueViewModel = new DataValueToolOptionViewModel(services,
                new ConfigurationOption<DataPointComponent>(option.Descriptor, option.Value.X),
                "X:");
            _xDataValueViewModel.ForwardProperty(this, src => src.Value, () => XDataValue, base.OnPropertyChanged);
            _xDataValueViewModel.ForwardProperty(this, src => src.Type, () => XDataType, base.OnPropertyChanged);


            _yDataValueViewModel = new DataValueToolOptionViewModel(services,
                new ConfigurationOption<DataPointComponent>(option.Descriptor, option.Value.Y),
                "Y:");
            _yDataValueViewModel.ForwardProperty(this, src => src.Value, () => YDataValue, base.OnPropertyChanged);
            _yDataValueViewModel.ForwardProperty(this, src => src.Type, () => YDataType, base.OnPropertyChanged);

        }

        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync() {
            var coordinator = Services.GetServiceOrThrow<ICoordinator>();

            // Both generations are started before any waiting, so neither has to wait for the
            // other to start.
            var xDataValueGeneration = _xDataValueViewModel.GenerationOptionValueAsync();
            var yDataValueGeneration = _yDataValueViewModel.GenerationOptionValueAsync();

            var anyValue = Tasks.WhenAll(xDataValueGeneration, yDataValueGeneration);
            // The builder reads .Result from each task, which needs both to have finished;
            // OnlyOnRanToCompletion asks that it run only when the combined wait completed
            // successfully.
            return coordinator.ContinueOnUI(anyValue,
                () => {
                    var dataPointWithDataTypesValue = new DataPointWithDataTypes(xDataValueGeneration.Result,
                                                                                 yDataValueGeneration.Result);
                    // The cast fixes the lambda's result to the non-generic ConfigurationOption
                    // that this method's task returns.
                    return (ConfigurationOption)new ConfigurationOption<DataPointWithDataTypes>(OptionDescriptor, dataPointWithDataTypesValue);
                },
                // We'll use the default scheduler here
                TaskContinuationOptions.OnlyOnRanToCompletion);
        }
    }
}

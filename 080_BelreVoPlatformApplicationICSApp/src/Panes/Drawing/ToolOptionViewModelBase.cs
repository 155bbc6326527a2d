/*
 * Base view models for one drawing-tool configuration option shown in an options pane. The
 * non-generic class looks up the option's category and affinities through the drawing tool
 * configuration option service at construction and keeps the option's descriptor for subclasses.
 * The generic class adds a typed Value seeded from the option. Subclasses implement
 * GenerateConfigurationOptionAsync to turn their current state back into a ConfigurationOption.
 */
using System;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing {
    public abstract class ToolOptionViewModelBase<T> : ToolOptionViewModelBase {
        private readonly ObservableProperty<T> _value;

        public T Value {
            get { return _value.Value; }
            set { _value.Value = value; }
        }

        protected ToolOptionViewModelBase(
            [UIServices] IServiceProvider services,
            ConfigurationOption<T> option, string valueLabel)
            : base(services, option, valueLabel) {
            // This runs after the base constructor, so the descriptor and category are already set
            // when the initial Value is taken from option.Value.
            _value = CreateProperty("Value", option.Value);
        }
    }

    public abstract class ToolOptionViewModelBase : ViewModelBase {
        private readonly ConfigurationOptionDescriptor _optionDescriptor;
        private readonly ObservableProperty<string> _categoryName;
        private readonly ConfigurationOptionAffinities _optionAffinities;

        public abstract Task<ConfigurationOption>
            GenerateConfigurationOptionAsync();

        protected ConfigurationOptionDescriptor OptionDescriptor {
            get { return _optionDescriptor; }
        }

        /// <summary>
        /// Starts as the constructor's valueLabel, and an empty string hides the label through
        /// IsLabelVisible.
        /// </summary>
        public string Label { get; protected set; }

        /// <summary>
        /// True only when Label is neither null nor empty.
        /// </summary>
        public bool IsLabelVisible { get { return !String.IsNullOrEmpty(Label); } }

        public string CategoryName {
            get { return _categoryName.Value; }
        }

        public ConfigurationOptionAffinities OptionAffinities {
            get { return _optionAffinities; }
        }

        protected ToolOptionViewModelBase(
            [UIServices] IServiceProvider services,
            ConfigurationOption option, string valueLabel)
            : base(services) {
            // These are Code Contracts preconditions: option and valueLabel must not be null, so a
            // subclass with no label passes an empty string.
            Contract.Requires(option != null);
            Contract.Requires(valueLabel != null);

            IDrawingToolConfigurationOptionService optionClassifier =
                services.GetServiceOrThrow
                    <IDrawingToolConfigurationOptionService>();
            ConfigurationOptionDescriptor optionDescriptor =
                option.Descriptor;
            // The classification is read only here; CategoryName and OptionAffinities keep what it
            // returns and expose no setters.
            ConfigurationOptionClassificationDescriptor classification =
                optionClassifier.GetOptionClassification(optionDescriptor);

            Label = valueLabel;
            _categoryName = CreateProperty(
                "CategoryName", classification.CategoryName);

            _optionDescriptor = optionDescriptor;
            _optionAffinities = classification.Affinities;
        }
    }
}

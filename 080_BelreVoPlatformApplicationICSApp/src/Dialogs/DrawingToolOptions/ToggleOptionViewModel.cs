/*
 * Holds one on/off setting and writes it back out as a boolean configuration option. The
 * constructor seeds IsOptionEnabled from the option's stored value and OptionLabel from the given
 * text, and GenerateConfigurationOptionAsync packs the current IsOptionEnabled under the same
 * OptionDescriptor.
 */
using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using System;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    public class ToggleOptionViewModel : ToolOptionViewModelBase<bool>
    {
        private readonly ObservableProperty<string> _optionLabel;
        private readonly ObservableProperty<bool> _isOptionEnabled;

        /// <summary>
        /// OptionLabel has no setter, so it keeps the displayLabel given to the constructor.
        /// </summary>
        public string OptionLabel => _optionLabel.Value;

        public bool IsOptionEnabled
        {
            get => _isOptionEnabled.Value;
            set => _isOptionEnabled.Value = value;
        }

        public ToggleOptionViewModel([UIServices] IServiceProvider services, ConfigurationOption<bool> option, string displayLabel) : base(services, option, "")
        {
            _isOptionEnabled = CreateProperty(nameof(IsOptionEnabled), option.Value);
            _optionLabel = CreateProperty(nameof(OptionLabel), displayLabel);
        }

        /// <inheritdoc cref="ToolOptionViewModelBase.GenerateConfigurationOptionAsync"/>
        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync()
        {
            // IsOptionEnabled is read at call time, so a toggle made after this call does not
            // appear in the returned option.
            return Tasks.FromResult<ConfigurationOption>(new ConfigurationOption<bool>(OptionDescriptor, IsOptionEnabled));
        }
    }
}

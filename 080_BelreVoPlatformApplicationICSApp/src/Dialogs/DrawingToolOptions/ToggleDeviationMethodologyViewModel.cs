/*
 * A toggle option that shows its caption through Label rather than through the inherited
 * OptionLabel.
 */
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    public class ToggleDeviationMethodologyViewModel : ToggleOptionViewModel
    {
        public ToggleDeviationMethodologyViewModel([UIServices] IServiceProvider services, ConfigurationOption<bool> option, string displayLabel) : base(services, option, "")
        {
            // The base receives an empty label, so OptionLabel stays empty and displayLabel
            // reaches only Label.
            Label = displayLabel;
        }
    }
}

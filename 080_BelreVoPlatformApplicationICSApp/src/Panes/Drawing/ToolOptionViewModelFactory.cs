/*
 * Turns a generic ConfigurationOption into the tool option view model that edits it. The option's
 * descriptor supplies the display label, looked up through the
 * IDrawingToolConfigurationOptionService from the services. It also supplies the option type that
 * the switch dispatches on. Each case converts the option to its typed payload with
 * TranslateOptionOrThrow and passes it, with the label, to the matching view model or factory
 * method. Types without a case end in NotSupportedException.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing {
    internal static class ToolOptionViewModelFactory {
        // ReSharper disable once MemberCanBePrivate.Global
        public static ToolOptionViewModelBase CreateViewModel(
            [UIServices] IServiceProvider services, ConfigurationOption option) {
            // Both arguments are required, and the services provider must be able to supply the
            // option service before any view model is built.
            Contract.Requires(services != null);
            Contract.Requires(option != null);

            var optionService = services.GetServiceOrThrow<IDrawingToolConfigurationOptionService>();
            var optionDescriptor = option.Descriptor;
            // The label is looked up before dispatch, so every call queries the option's
            // classification. This includes an unsupported type and ExtendLineDirection, which
            // ignores the label.
            var label = optionService.GetOptionClassification(optionDescriptor).DisplayLabel;

            var optionType = optionDescriptor.OptionType;
            switch(optionType) {

            case ConfigurationOptionType.SeriesLineColor:
                return new ColorToolOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<SeriesColorInfo>(option), label);

            case ConfigurationOptionType.SeriesFillColor:
                return new Dialogs.DrawingToolOptions.FillColorToolOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<SeriesFillColorInfo>(option), label);

            case ConfigurationOptionType.SeriesFillColorTransparencyOptions:
                return new Dialogs.DrawingToolOptions.FillColorTransparencyToolOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<SeriesFillColorTransparencyOptionsInfo>(option), label);

            // Required and optional line options share one view model class but go through
            // different factory methods, which set up the label and the enabled flag differently.
            case ConfigurationOptionType.RequiredSeriesLineOptions:
                return LineOptionsToolOptionViewModel.CreateRequiredSeriesViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<SeriesLineOptionsInfo>(option), label);

            case ConfigurationOptionType.OptionalSeriesLineOptions:
                return LineOptionsToolOptionViewModel.CreateOptionalSeriesViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<OptionalSeriesLineOptionsInfo>(option), label);

            case ConfigurationOptionType.StandardDeviationBandsLineOptions:
                return new Dialogs.DrawingToolOptions.StandardDeviationBandsLineOptionsViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<StandardDeviationBandsLineOptionsInfo>(option), label);

            case ConfigurationOptionType.ChangeOverRangeSeriesLineOptions:
                return new Dialogs.DrawingToolOptions.ChangeOverRangeSeriesLineOptionsViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<ChangeOverRangeSeriesLineOptionsInfo>(option), label);

            case ConfigurationOptionType.SeriesFontOptions:
                return new Dialogs.DrawingToolOptions.SeriesFontOptionsViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<SeriesFontOptionsInfo>(option), label);

            // This is the only case built without the display label.
            case ConfigurationOptionType.ExtendLineDirection:
                return new ExtendBaselineToolOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<ExtendLineDirection>(option));

            // A single data point component gets one value editor, whereas the WithDataTypes
            // variant below gets an X/Y pair through DataPointToolOptionViewModel.
            case ConfigurationOptionType.DataPointComponent:
                return new DataValueToolOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<DataPointComponent>(option), label);

            case ConfigurationOptionType.DataPointComponentWithDataTypes:
                return new DataPointToolOptionViewModel(services, ConfigurationOption.TranslateOptionOrThrow<DataPointWithDataTypes>(option), label);

            // Both toggle types carry a bool payload but map to different view models, so the
            // option type, not the payload type, selects the editor.
            case ConfigurationOptionType.ToggleOption:
                return new Dialogs.DrawingToolOptions.ToggleOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<bool>(option), label);

            case ConfigurationOptionType.ToggleDeviationMethodology:
                return new Dialogs.DrawingToolOptions.ToggleDeviationMethodologyViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<bool>(option), label);

            case ConfigurationOptionType.DecimalPrecision:
                return new Dialogs.DrawingToolOptions.DecimalPrecisionOptionViewModel(services,
                                                                                      ConfigurationOption.TranslateOptionOrThrow<DecimalPrecision>(option), label);

            case ConfigurationOptionType.ToggleDecimalPrecision:
                return new Dialogs.DrawingToolOptions.ToggleDecimalPrecisionOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<ToggleDecimalPrecision>(option), label);

            case ConfigurationOptionType.FibonacciLevels:
                return new Dialogs.DrawingToolOptions.FibonacciLevelsOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<FibonacciLevels>(option), label);

            case ConfigurationOptionType.FibonacciLabels:
                return new Dialogs.DrawingToolOptions.FibonacciLabelOptionViewModel(services,
                    ConfigurationOption.TranslateOptionOrThrow<FibonacciLabels>(option), label);

            }

            // Reached for any option type not listed in the switch.
            throw new NotSupportedException();
        }
    }
}

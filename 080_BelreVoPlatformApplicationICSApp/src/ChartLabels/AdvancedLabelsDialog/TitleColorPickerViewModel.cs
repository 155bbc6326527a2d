/*
 * Models the choice of a title's colour in the advanced labels dialog. The picker holds the chosen
 * option kind (ColorType) and a view model for that kind (CurrentOption). Whenever ColorType
 * changes, CurrentOption is replaced with a new view model built from a default model. The static
 * Create factory maps a TitleColorOption model to its view model subclass, and GetTitleColorOption
 * turns the edited state back into a new model. Only the specific-colour view model uses the
 * service provider, to get dialog services for its colour picker.
 */
using System;
using System.Diagnostics.CodeAnalysis;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;

using GalaSoft.MvvmLight.Command;

using BelreVo.Platform.Application.ICS.Application.Services;
using System.Windows.Media;
using System.Windows.Input;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Application.Dialogs;

namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog
{
    public class TitleColorOptionPickerViewModel : ObservableObject
    {
        private readonly IServiceProvider _services;

        private readonly ObservableProperty<TitleColorOptions> _colorType;

        /// <summary>
        /// Lists every value of the TitleColorOptions enum, through the EnumAsEnumerable extension,
        /// for the user to choose a kind from.
        /// </summary>
        public IEnumerable<TitleColorOptions> TitleColorOptions
        {
            get { return typeof(TitleColorOptions).EnumAsEnumerable<TitleColorOptions>(); }
        }

        public TitleColorOptions ColorType
        {
            get => _colorType.Value;
            set => _colorType.Value = value;
        }

        private readonly ObservableProperty<TitleColorOptionViewModel> _currentOption;

        public TitleColorOptionViewModel CurrentOption
        {
            get => _currentOption.Value;
            set => _currentOption.Value = value;
        }

        public TitleColorOptionPickerViewModel(TitleColorOption currentOption, IServiceProvider services)
        {
            System.Diagnostics.Contracts.Contract.Requires(null != currentOption);
            System.Diagnostics.Contracts.Contract.Requires(null != services);

            _services = services;

            // Both properties are seeded from the incoming model, so the picker opens on the
            // existing kind and values.
            _colorType = CreateProperty(nameof(ColorType), currentOption.OptionType);
            _currentOption = CreateProperty(nameof(CurrentOption), TitleColorOptionViewModel.Create(currentOption, _services));

            // The handler is attached after the initial values are set, so construction does not
            // replace the view model just built from currentOption.
            _colorType.ValueChanged += ColorTypeOnValueChanged;
        }

        /// <summary>
        /// Each change builds a new option view model from default model values, so edits made
        /// under the previous kind are discarded. Switching from Series to Styleset and back to
        /// Series gives series number 1 again, that is, model index 0.
        /// </summary>
        private void ColorTypeOnValueChanged(object sender, ValueChangedEventArgs<TitleColorOptions> valueChangedEventArgs)
        {
            switch (valueChangedEventArgs.NewValue)
            {
                case ICS.Model.TitleColorOptions.Styleset:
                    CurrentOption = TitleColorOptionViewModel.Create(new FollowStyleset(), _services);
                    break;
                case ICS.Model.TitleColorOptions.Series:
                    CurrentOption = TitleColorOptionViewModel.Create(new FollowSeriesColor(0), _services);
                    break;
                case ICS.Model.TitleColorOptions.SpecificColor:
                    CurrentOption = TitleColorOptionViewModel.Create(new SpecificColor(0), _services);
                    break;
                default:
                    throw new ArgumentOutOfRangeException("Newly selected value is not in the range of expected color options");
            }
        }
    }

    public abstract class TitleColorOptionViewModel : ObservableObject
    {

        public abstract TitleColorOption GetTitleColorOption();

        /// <summary>
        /// Dispatches on OptionType and casts to the matching model class. If OptionType does not
        /// match the runtime type, the cast throws InvalidCastException. An enum value with no case
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        public static TitleColorOptionViewModel Create(TitleColorOption currentOption, IServiceProvider services)
        {
            System.Diagnostics.Contracts.Contract.Requires(null != currentOption);
            System.Diagnostics.Contracts.Contract.Requires(null != services);

            var type = currentOption.OptionType;
            switch (type)
            {
                case ICS.Model.TitleColorOptions.Styleset:
                    return new FollowStylsetOptionViewModel((FollowStyleset)currentOption);

                case ICS.Model.TitleColorOptions.Series:
                    return new FollowSeriesColorOptionViewModel((FollowSeriesColor)currentOption);

                case ICS.Model.TitleColorOptions.SpecificColor:
                    // This is the only branch that uses the service provider. GetServiceOrThrow
                    // means IDialogServices must be registered even though the other kinds never
                    // touch it.
                    return new SpecificColorOptionViewModel((SpecificColor)currentOption, services.GetServiceOrThrow<IDialogServices>());

                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// The model is accepted but not stored; each subclass copies the values it needs into its
        /// own observable properties.
        /// </summary>
        protected TitleColorOptionViewModel(TitleColorOption currentOption)
        {
        }
    };

    /// <summary>
    /// Shows the series number one-based while the model keeps it zero-based.
    /// </summary>
    public class FollowSeriesColorOptionViewModel : TitleColorOptionViewModel
    {

        private readonly ObservableProperty<Int32> _seriesNumberToFollow;

        public Int32 SeriesNumberToFollow
        {
            get => _seriesNumberToFollow.Value;
            set => _seriesNumberToFollow.Value = value;
        }

        public FollowSeriesColorOptionViewModel(FollowSeriesColor currentOption) : base(currentOption)
        {
            // Converts to one-based for display: a model value of 0 appears as 1.
            _seriesNumberToFollow = CreateProperty(nameof(SeriesNumberToFollow), currentOption.SeriesNumberToFollow + 1);
        }

        /// <summary>
        /// Reverses the offset: a displayed 3 produces FollowSeriesColor(2).
        /// </summary>
        public override TitleColorOption GetTitleColorOption()
        {
            return new FollowSeriesColor(SeriesNumberToFollow - 1);
        }
    }
    public class SpecificColorOptionViewModel : TitleColorOptionViewModel
    {

        private readonly ObservableProperty<Color> _color;
        private readonly RelayCommand _openColorDialogCommand;
        private readonly IDialogServices _dialogServices;

        public ICommand OpenColorDialogCommand => _openColorDialogCommand;

        public Color Color
        {
            get => _color.Value;
            set => _color.Value = value;
        }

        /// <summary>
        /// The picker is given default(Color) rather than the current Color. Color changes only
        /// when LaunchColorPicker returns true, so a cancelled dialog leaves it as it was.
        /// </summary>
        private void OpenColorDialogCommandHandler()
        {
            Color color = default(Color);
            if (_dialogServices.LaunchColorPicker(ref color))
            {
                Color = color;
            }
        }

        public SpecificColorOptionViewModel(SpecificColor currentOption, IDialogServices dialogServices) : base(currentOption)
        {
            System.Diagnostics.Contracts.Contract.Requires(null != currentOption);
            System.Diagnostics.Contracts.Contract.Requires(null != dialogServices);

            _color = CreateProperty(nameof(Color), currentOption.Color);
            _openColorDialogCommand = new RelayCommand(OpenColorDialogCommandHandler);
            _dialogServices = dialogServices;
        }

        /// <summary>
        /// Builds a new model from the current Color each time it is called.
        /// </summary>
        public override TitleColorOption GetTitleColorOption()
        {
            return new SpecificColor(Color);
        }
    }
    /// <summary>
    /// Carries no editable state, so the model it returns is always a fresh FollowStyleset.
    /// </summary>
    public class FollowStylsetOptionViewModel : TitleColorOptionViewModel
    {
        public FollowStylsetOptionViewModel(FollowStyleset currentOption) : base(currentOption)
        {
        }

        public override TitleColorOption GetTitleColorOption()
        {
            return new FollowStyleset();
        }
    }
}

/*
 * A templated toolbar control with no behaviour of its own. It exposes an address string, a flag
 * for whether the favourite menu is open and a set of command slots as dependency properties. A
 * view model can bind to these, and the control template can wire its buttons to them. Every
 * command starts as null, the address as null and the flag as false. Until the owner supplies a
 * command, the button bound to it has nothing to run. The meaning of each action lives in whatever
 * objects are bound in, not in this class.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class SdmMainToolbar : Control
    {
        /// <summary>
        /// A plain string with no validation or change callback; whatever is bound passes through
        /// unchanged.
        /// </summary>
        public static readonly DependencyProperty AddressProperty = DependencyProperty.Register(
            "Address", typeof (string), typeof (SdmMainToolbar), new PropertyMetadata(default(string)));

        /// <summary>
        /// Back and forward are separate slots, so each can report its own CanExecute and the
        /// template can enable the two buttons independently.
        /// </summary>
        public static readonly DependencyProperty NavigateBackCommandProperty = DependencyProperty.Register(
            "NavigateBackCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty NavigateForwardCommandProperty = DependencyProperty.Register(
            "NavigateForwardCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        /// <summary>
        /// Unlike every other command property here, this name has no Command suffix, so bindings
        /// and templates must use NavigateHomePage exactly.
        /// </summary>
        public static readonly DependencyProperty NavigateHomePageProperty = DependencyProperty.Register(
            "NavigateHomePage", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty RefreshCommandProperty = DependencyProperty.Register(
            "RefreshCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty OpenFileCommandProperty = DependencyProperty.Register(
            "OpenFileCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        /// <summary>
        /// Registered just like the other commands; nothing in this class treats it differently.
        /// </summary>
        public static readonly DependencyProperty TestOnlyCommandProperty = DependencyProperty.Register(
            "TestOnlyCommand", typeof (ICommand), typeof(SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty SaveAsCommandProperty = DependencyProperty.Register(
            "SaveAsCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty ToggleSearchModeCommandProperty = DependencyProperty.Register(
            "ToggleSearchModeCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        public static readonly DependencyProperty OpenSettingsCommandProperty = DependencyProperty.Register(
            "OpenSettingsCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        /// <summary>
        /// The only bool here, defaulting to false. Because it is a dependency property, the
        /// template's menu and the owning view can both bind to it and share the open state.
        /// </summary>
        public static readonly DependencyProperty IsFavoriteMenuOpenProperty = DependencyProperty.Register(
            "IsFavoriteMenuOpen", typeof (bool), typeof (SdmMainToolbar), new PropertyMetadata(false));

        public static readonly DependencyProperty PrintCommandProperty = DependencyProperty.Register(
            "PrintCommand", typeof (ICommand), typeof (SdmMainToolbar), new PropertyMetadata(default(ICommand)));

        public ICommand ToggleSearchModeCommand
        {
            // Uses a direct cast, which is fine because SetValue already rejects values that do
            // not match the registered ICommand type; an unset slot reads back as null.
            get { return (ICommand) GetValue(ToggleSearchModeCommandProperty); }
            set { SetValue(ToggleSearchModeCommandProperty, value); }
        }

        public ICommand PrintCommand
        {
            get { return (ICommand) GetValue(PrintCommandProperty); }
            set { SetValue(PrintCommandProperty, value); }
        }

        public bool IsFavoriteMenuOpen
        {
            // Unboxes the stored bool; the registered default of false means this never reads
            // null.
            get { return (bool)GetValue(IsFavoriteMenuOpenProperty); }
            set { SetValue(IsFavoriteMenuOpenProperty, value); }
        }

        public ICommand OpenSettingsCommand
        {
            get { return (ICommand) GetValue(OpenSettingsCommandProperty); }
            set { SetValue(OpenSettingsCommandProperty, value); }
        }

        public ICommand SaveAsCommand
        {
            get { return (ICommand) GetValue(SaveAsCommandProperty); }
            set { SetValue(SaveAsCommandProperty, value); }
        }

        public ICommand TestOnlyCommand
        {
            get { return (ICommand) GetValue(TestOnlyCommandProperty); }
            set { SetValue(TestOnlyCommandProperty, value); }
        }

        public ICommand OpenFileCommand
        {
            get { return (ICommand) GetValue(OpenFileCommandProperty); }
            set { SetValue(OpenFileCommandProperty, value); }
        }

        public string Address
        {
            // Uses as, so an unset address reads back as null rather than an empty string.
            get { return GetValue(AddressProperty) as string; }
            set { SetValue(AddressProperty, value); }
        }

        public ICommand NavigateBackCommand
        {
            get { return (ICommand) GetValue(NavigateBackCommandProperty); }
            set { SetValue(NavigateBackCommandProperty, value); }
        }

        public ICommand NavigateForwardCommand
        {
            get { return (ICommand) GetValue(NavigateForwardCommandProperty); }
            set { SetValue(NavigateForwardCommandProperty, value); }
        }

        /// <summary>
        /// Getter and setter use the NavigateHomePage property as registered, matching the name
        /// without a Command suffix.
        /// </summary>
        public ICommand NavigateHomePage
        {
            get { return (ICommand) GetValue(NavigateHomePageProperty); }
            set { SetValue(NavigateHomePageProperty, value); }
        }

        public ICommand RefreshCommand
        {
            get { return (ICommand) GetValue(RefreshCommandProperty); }
            set { SetValue(RefreshCommandProperty, value); }
        }

        public SdmMainToolbar()
        {
        }
    }
}

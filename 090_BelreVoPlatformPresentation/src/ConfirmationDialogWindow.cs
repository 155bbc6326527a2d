/*
 * Declares the window's two routed commands and its two styling dependency properties, each
 * wrapped by a CLR property that only reads or writes the property store. A new window starts in
 * DialogMode.Passive with the Carbon theme until a style, binding or caller sets otherwise.
 */
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// A dialog window of the platform. Its buttons raise OkayCommand or CancelCommand, which the
    /// dialog handles in its own command bindings.
    /// </summary>
    public class ConfirmationDialogWindow : Window
    {
        /// <summary>
        /// The name and the owner type identify the command, and XAML refers to it as a static
        /// member of this class.
        /// </summary>
        public static readonly RoutedCommand OkayCommand = new RoutedCommand(nameof(OkayCommand), typeof(ConfirmationDialogWindow));

        public static readonly RoutedCommand CancelCommand = new RoutedCommand(nameof(CancelCommand), typeof(ConfirmationDialogWindow));

        /// <summary>
        /// Registered under nameof(DialogType), so the registered name follows the wrapper property
        /// if it is renamed.
        /// </summary>
        public static readonly DependencyProperty DialogTypeProperty =
            DependencyProperty.Register(nameof(DialogType), typeof(DialogMode), typeof(ConfirmationDialogWindow), new PropertyMetadata(DialogMode.Passive));

        public static readonly DependencyProperty DialogThemeTypeProperty =
            DependencyProperty.Register(nameof(DialogThemeType), typeof(DialogThemeMode), typeof(ConfirmationDialogWindow), new PropertyMetadata(DialogThemeMode.Carbon));

        public DialogMode DialogType
        {
            // Bindings and styles set DialogTypeProperty directly and bypass this wrapper, so
            // logic added to the getter or setter would not always run.
            get { return (DialogMode)GetValue(DialogTypeProperty); }
            set { SetValue(DialogTypeProperty, value); }
        }

        public DialogThemeMode DialogThemeType
        {
            get { return (DialogThemeMode)GetValue(DialogThemeTypeProperty); }
            set { SetValue(DialogThemeTypeProperty, value); }
        }
    }
}

/*
 * Shows a list box of wrapper functions and can scroll it back to its first item when the
 * ResetScroll property is set to true. A menu inside the control hands keyboard focus on to the
 * next element as soon as the menu itself receives it.
 */
namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    using BelreVo.TaskPane.Lib;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    /// <summary>Interaction logic for WrapperFunctionControl.xaml.</summary>
    public partial class WrapperFunctionControl : UserControl
    {
        #region Static Read-only Fields

        /// <summary>The reset scroll dependency property.</summary>
        public static readonly DependencyProperty ResetScrollProperty = DependencyProperty.Register(
            name:                "ResetScroll",
            propertyType:        typeof(bool),
            ownerType:           typeof(WrapperFunctionControl),
            typeMetadata:        new PropertyMetadata(
                defaultValue: false,
                propertyChangedCallback: new PropertyChangedCallback(ResetScrollPropertyChangedCallback)));

        #endregion

        #region Constructors and Destructors

        /// <summary>Initializes a new instance of the <see cref="WrapperFunctionControl" /> class.</summary>
        public WrapperFunctionControl()
        {
            this.InitializeComponent();
        }

        #endregion

        #region Public Properties

        /// <summary>Gets or sets a value indicating whether [reset scroll].</summary>
        public bool ResetScroll
        {
            get => (bool)this.GetValue(ResetScrollProperty);
            set => this.SetValue(ResetScrollProperty, value);
        }

        #endregion

        #region Methods

        /// <summary>
        /// WPF calls this only when ResetScroll actually changes. Setting it to true twice in a row
        /// scrolls only once, so a caller has to set it back to false before it can trigger the
        /// scroll again.
        /// </summary>
        private static void ResetScrollPropertyChangedCallback(
            DependencyObject   obj,
            DependencyPropertyChangedEventArgs e)
        {
            // An empty list is skipped because Items[0] would throw.
            if ((bool)e.NewValue && obj is WrapperFunctionControl ctrl && ctrl.WrapperListBox.Items.Count > 0)
            {
                ctrl.WrapperListBox.ScrollIntoView(ctrl.WrapperListBox.Items[0]);
            }
        }

        /// <summary>
        /// When the menu itself has keyboard focus, focus moves to the next element in tab order.
        /// Keyboard navigation therefore passes over the menu rather than stopping on it.
        /// </summary>
        private void Menu_IsKeyboardFocusedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (sender is Menu menu &&
                menu.IsKeyboardFocused &&
                Keyboard.FocusedElement is UIElement element)
            {
                element.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }

        #endregion
    }
}

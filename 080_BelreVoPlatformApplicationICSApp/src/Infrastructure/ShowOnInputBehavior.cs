/*
 * Behavior that shows its element while the pointer is over MouseTarget, or while KeyboardTarget
 * holds focus and the keyboard was the last input device; otherwise it hides the element. Two
 * private properties are bound to those targets' state and serve only as change signals that make
 * it re-evaluate.
 */
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Changes the visibility of the associated object based on user input.
    /// </summary>
    public class ShowOnInputBehavior : Behavior<UIElement>
    {
        public static readonly DependencyProperty MouseTargetProperty =
            DependencyProperty.Register("MouseTarget", typeof(UIElement), typeof(ShowOnInputBehavior));

        public static readonly DependencyProperty KeyboardTargetProperty =
            DependencyProperty.Register("KeyboardTarget", typeof(UIElement), typeof(ShowOnInputBehavior));

        /// <summary>
        /// Never read directly; its binding only turns changes of MouseTarget.IsMouseOver into a
        /// callback.
        /// </summary>
        private static readonly DependencyProperty IsMouseOverTargetProperty =
            DependencyProperty.Register("IsMouseOverTarget", typeof(bool), typeof(ShowOnInputBehavior),
                new FrameworkPropertyMetadata(false, (d, e) => ((ShowOnInputBehavior)d).OnTrackedPropertyChanged(e)));

        private static readonly DependencyProperty IsKeyboardTargetFocusedProperty =
            DependencyProperty.Register("IsKeyboardTargetFocused", typeof(bool), typeof(ShowOnInputBehavior),
                new FrameworkPropertyMetadata(false, (d, e) => ((ShowOnInputBehavior)d).OnTrackedPropertyChanged(e)));

        public UIElement MouseTarget
        {
            get { return (UIElement)GetValue(MouseTargetProperty); }
            set { SetValue(MouseTargetProperty, value); }
        }

        public UIElement KeyboardTarget
        {
            get { return (UIElement)GetValue(KeyboardTargetProperty); }
            set { SetValue(KeyboardTargetProperty, value); }
        }

        protected override void OnAttached()
        {
            base.OnAttached();

            // The path runs through MouseTarget on this behavior, so the binding follows a later
            // change of MouseTarget as well as changes to that target's IsMouseOver.
            var mouseBinding = new Binding("MouseTarget.IsMouseOver") { Source = this };
            BindingOperations.SetBinding(this, IsMouseOverTargetProperty, mouseBinding);

            var keyboardBinding = new Binding("KeyboardTarget.IsKeyboardFocusWithin") { Source = this };
            BindingOperations.SetBinding(this, IsKeyboardTargetFocusedProperty, keyboardBinding);

            // Sets the starting visibility, because the bindings raise no change while the tracked
            // values stay at their default of false.
            EvaluateVisibility();
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();

            ClearValue(IsMouseOverTargetProperty);
            ClearValue(IsKeyboardTargetFocusedProperty);

            // Clearing the local value hands visibility back to styles, bindings or the default.
            AssociatedObject.ClearValue(UIElement.VisibilityProperty);
        }

        private void OnTrackedPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            EvaluateVisibility();
        }

        private void EvaluateVisibility()
        {
            if (AssociatedObject == null)
            {
                return;
            }

            // The targets are read directly, and a null target counts as not hovered or not
            // focused.
            var isMouseOverTarget = (MouseTarget != null) && (MouseTarget.IsMouseOver);
            var isKeyboardTargetFocused = (KeyboardTarget != null) && (KeyboardTarget.IsKeyboardFocusWithin);
            // Requiring the keyboard as the latest device means focus gained by a click does not
            // show the element. For example, tabbing into KeyboardTarget shows it, but clicking
            // into it does not unless the pointer is over MouseTarget.
            var isKeyboardMostRecentInputDevice = (InputManager.Current.MostRecentInputDevice is KeyboardDevice);

            if (isMouseOverTarget || (isKeyboardTargetFocused && isKeyboardMostRecentInputDevice))
            {
                AssociatedObject.Visibility = Visibility.Visible;
            }
            else
            {
                // Hidden rather than Collapsed keeps the element's layout space, so showing and
                // hiding it does not shift its neighbours.
                AssociatedObject.Visibility = Visibility.Hidden;
            }
        }
    }
}

/*
 * Keeps a Selector's selected item in step with a bound SelectedItem value. Source-to-control
 * changes are written straight onto the control. A user's change is not written back to the bound
 * value, though: it is passed to UpdateCommand. If the bound value still differs afterwards, the
 * control is snapped back to it. So the view model decides whether a selection is accepted.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public class BoundSelectionBehavior : Behavior<Selector>
    {
        public static readonly DependencyProperty SelectedItemProperty =
            DependencyProperty.Register(
                "SelectedItem",
                typeof(object),
                typeof(BoundSelectionBehavior),
                new PropertyMetadata((s,e) => ((BoundSelectionBehavior)s).OnSourceSelectedItemChanged(e)));

        public object SelectedItem
        {
            get { return GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        public static readonly DependencyProperty UpdateCommandProperty =
            DependencyProperty.Register(
                "UpdateCommand",
                typeof(ICommand),
                typeof(BoundSelectionBehavior));

        public ICommand UpdateCommand
        {
            get { return (ICommand)GetValue(UpdateCommandProperty); }
            set { SetValue(UpdateCommandProperty, value); }
        }

        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.SelectionChanged += OnTargetSelectionChanged;
            // Pushes the current bound value in at attach time, since the change callback may have
            // fired while no control was attached.
            AssociatedObject.SelectedItem = SelectedItem;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.SelectionChanged -= OnTargetSelectionChanged;
        }

        private void OnSourceSelectedItemChanged(DependencyPropertyChangedEventArgs e)
        {
            // Bound changes that arrive before attach or after detach are ignored; OnAttached
            // catches up later.
            if (AssociatedObject == null) return;
            var obj = e.NewValue;
            // The equality check avoids assigning the same item again, which would raise
            // SelectionChanged and re-enter OnTargetSelectionChanged needlessly.
            if (!Equals(obj, AssociatedObject.SelectedItem))
                AssociatedObject.SelectedItem = obj;
        }

        private void OnTargetSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var obj = AssociatedObject.SelectedItem;
            // Also stops the loop when this handler was triggered by OnSourceSelectedItemChanged
            // setting the control to the bound value.
            if (Equals(obj, SelectedItem)) return;
            if ((UpdateCommand != null) && UpdateCommand.CanExecute(obj))
                UpdateCommand.Execute(obj);

            // Example: the bound value is A and the user picks B. If the command updates the bound
            // value to B, nothing happens here. If the command is null, refuses, or leaves the
            // value at A, the control is reset to A.
            if (!Equals(AssociatedObject.SelectedItem, SelectedItem))
                AssociatedObject.SelectedItem = SelectedItem;
        }
    }
}

/*
 * Behavior that binds one dependency property on Target one-way to the same dependency property on
 * the associated object, so values flow from the associated object to the target. The binding is
 * made on attach and cleared on detach. Whenever Target or Property changes, the binding for the
 * old target and property pair is cleared before the new one is made. No binding exists unless
 * Target and Property are both set.
 */
using System.Diagnostics.Contracts;
using System.Windows;
using System.Windows.Data;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Propagates a property value from one dependency object to another
    /// through data binding.
    /// </summary>
    /// <remarks>
    /// This behavior only supports one-way binding from the associated object
    /// (binding source) to the target object.  The source property must be a
    /// read-only dependency object.
    /// </remarks>
    public class PropagatePropertyBehavior : Behavior<DependencyObject>
    {
        public static readonly DependencyProperty TargetProperty =
            DependencyProperty.Register("Target", typeof(DependencyObject), typeof(PropagatePropertyBehavior),
                new FrameworkPropertyMetadata(
                    (d, e) => ((PropagatePropertyBehavior)d).OnTargetChanged(e)
                )
            );

        public static readonly DependencyProperty PropertyProperty =
            DependencyProperty.Register("Property", typeof(DependencyProperty), typeof(PropagatePropertyBehavior),
                new FrameworkPropertyMetadata(
                    (d, e) => ((PropagatePropertyBehavior)d).OnPropertyChanged(e)
                )
            );

        /// <summary>
        /// The target dependency object to propagate the property to
        /// </summary>
        public DependencyObject Target
        {
            get { return (DependencyObject)GetValue(TargetProperty); }
            set { SetValue(TargetProperty, value); }
        }

        /// <summary>
        /// The property on the associated object to bind to and propagate
        /// </summary>
        public DependencyProperty Property
        {
            get { return (DependencyProperty)GetValue(PropertyProperty); }
            set { SetValue(PropertyProperty, value); }
        }

        protected override void OnAttached()
        {
            base.OnAttached();
            // Either may still be unset when the behavior attaches; the change callbacks then make
            // the binding once both are present.
            if (Target != null && Property != null)
                AttachBinding(Target, Property);
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            if (Target != null && Property != null)
                DetachBinding(Target, Property);
        }

        private void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            var oldValue = (DependencyProperty)e.OldValue;
            var newValue = (DependencyProperty)e.NewValue;

            // The binding under the previous property is cleared before the new one is made, so
            // the target keeps no binding for a property that is no longer configured.
            if (Target != null && oldValue != null)
                DetachBinding(Target, oldValue);

            // AssociatedObject is checked because Property may be set in XAML before the behavior
            // attaches; OnAttached covers that case.
            if (Target != null && AssociatedObject != null && newValue != null)
                AttachBinding(Target, newValue);
        }

        private void OnTargetChanged(DependencyPropertyChangedEventArgs e)
        {
            var oldValue = (DependencyObject)e.OldValue;
            var newValue = (DependencyObject)e.NewValue;

            // The old target's binding is cleared with the current Property, which is still the
            // one it was bound with.
            if (oldValue != null && Property != null)
                DetachBinding(oldValue, Property);

            if (newValue != null && AssociatedObject != null && Property != null)
                AttachBinding(newValue, Property);
        }

        private void AttachBinding(DependencyObject target, DependencyProperty property)
        {
            Contract.Requires(AssociatedObject != null);
            Contract.Requires(target != null);
            Contract.Requires(property != null);

            // The same DependencyProperty serves as the source path and as the target property.
            // For example, setting Property to Tag makes Target.Tag follow AssociatedObject.Tag.
            var binding = new Binding
            {
                Source = AssociatedObject,
                Path = new PropertyPath(property),
                Mode = BindingMode.OneWay
            };

            BindingOperations.SetBinding(target, property, binding);
        }

        private void DetachBinding(DependencyObject target, DependencyProperty property)
        {
            Contract.Requires(target != null);
            Contract.Requires(property != null);

            // Clearing the binding removes the target's local value, so the property falls back to
            // any style or default value.
            BindingOperations.ClearBinding(target, property);
        }
    }
}

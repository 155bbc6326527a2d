/*
 * Trigger action that, when invoked, assigns Value to the dependency property Property on the
 * targeted object.
 */
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public class SetterAction : System.Windows.Interactivity.TargetedTriggerAction<DependencyObject>
    {
        public static readonly DependencyProperty PropertyProperty =
            DependencyProperty.Register("Property", typeof(DependencyProperty),
                typeof(SetterAction));

        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(object), typeof(SetterAction));

        public DependencyProperty Property
        {
            get { return (DependencyProperty)GetValue(PropertyProperty); }
            set { SetValue(PropertyProperty, value); }
        }

        public object Value
        {
            get { return GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        protected override void Invoke(object parameter)
        {
            if (Target != null)
            {
                // Value is stored as a local value, so it overrides styles and triggers until it
                // is cleared. With no resolved target nothing happens.
                Target.SetValue(Property, Value);
            }
        }
    }
}

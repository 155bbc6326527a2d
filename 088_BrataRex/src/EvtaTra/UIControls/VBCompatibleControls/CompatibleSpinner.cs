/*
 * A Spinner extended with an integer Value that is clamped between Min and Max, and with separate
 * bubbling SpinUp and SpinDown events. Clicks on template buttons named IncreaseButton and
 * DecreaseButton reach OnRepeatButtonClicked through a ButtonBase.Click handler. That handler
 * calls OnSpin, which raises SpinUp or SpinDown depending on the direction.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System;
    using System.Windows;
    using System.Windows.Controls.Primitives;
    using EvtaTra.Utilities;
    using Microsoft.Windows.Controls;

    public class CompatibleSpinner : Spinner
    {
        /// <summary>
        /// The defaults are int.MaxValue and int.MinValue, so Value isn't restricted until the
        /// limits are set.
        /// </summary>
        public static readonly DependencyProperty MaxProperty = DependencyProperty.Register("Max", typeof(int), typeof(CompatibleSpinner), new PropertyMetadata(int.MaxValue));
        public static readonly DependencyProperty MinProperty = DependencyProperty.Register("Min", typeof(int), typeof(CompatibleSpinner), new PropertyMetadata(int.MinValue));
        /// <summary>
        /// CoerceValue keeps each value set here inside the Min and Max range.
        /// </summary>
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(int), typeof(CompatibleSpinner), new PropertyMetadata(0, null, CoerceValue));
        public static readonly RoutedEvent SpinUpEvent = EventManager.RegisterRoutedEvent("SpinUp", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CompatibleSpinner));
        public static readonly RoutedEvent SpinDownEvent = EventManager.RegisterRoutedEvent("SpinDown", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CompatibleSpinner));

        public CompatibleSpinner()
        {
            // Handling ButtonBase.ClickEvent on the spinner catches clicks that bubble up from
            // buttons inside its template.
            base.AddHandler(ButtonBase.ClickEvent, new RoutedEventHandler(OnRepeatButtonClicked));
        }

        public event RoutedEventHandler SpinUp
        {
            add { base.AddHandler(SpinUpEvent, value); }
            remove { base.RemoveHandler(SpinUpEvent, value); }
        }

        public event RoutedEventHandler SpinDown
        {
            add { base.AddHandler(SpinDownEvent, value); }
            remove { base.RemoveHandler(SpinDownEvent, value); }
        }

        public int Max
        {
            get { return (int)base.GetValue(MaxProperty); }
            set { base.SetValue(MaxProperty, value); }
        }

        public int Min
        {
            get { return (int)base.GetValue(MinProperty); }
            set { base.SetValue(MinProperty, value); }
        }

        public int Value
        {
            get { return (int)base.GetValue(ValueProperty); }
            set { base.SetValue(ValueProperty, value); }
        }

        public bool Enabled
        {
            get { return base.IsEnabled; }
            set { base.IsEnabled = value; }
        }

        protected override void OnSpin(SpinEventArgs e)
        {
            base.OnSpin(e);
            base.RaiseEvent(e.Direction == SpinDirection.Increase
                ? new RoutedEventArgs(SpinUpEvent, this)
                : new RoutedEventArgs(SpinDownEvent, this));
        }

        /// <summary>
        /// Example: with Min 0 and Max 10, 15 becomes 10 and -3 becomes 0. Max is applied last, so
        /// it wins when Min exceeds Max: with Min 5 and Max 3, a value of 4 becomes 5 and then 3.
        /// </summary>
        private static object CoerceValue(DependencyObject sender, object value)
        {
            try
            {
                CompatibleSpinner spinner = (CompatibleSpinner)sender;
                int newValue = (int)value;
                newValue = Math.Max(spinner.Min, newValue);
                newValue = Math.Min(spinner.Max, newValue);
                return newValue;
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }

            // Reached only after a failure, such as a value that isn't an int; the value is then
            // returned without coercion.
            return value;
        }

        private void OnRepeatButtonClicked(object sender, RoutedEventArgs routedEventArgs)
        {
            try
            {
                ButtonBase button = routedEventArgs.OriginalSource as ButtonBase;
                if (button == null)
                {
                    return;
                }

                // Buttons are matched by their element Name, and any other button in the template
                // is ignored.
                switch (button.Name)
                {
                    case "IncreaseButton":
                        OnSpin(new SpinEventArgs(SpinDirection.Increase));
                        break;
                    case "DecreaseButton":
                        OnSpin(new SpinEventArgs(SpinDirection.Decrease));
                        break;
                }
            }
            catch (Exception exc)
            {
                Logger.LogError(exc);
            }
        }
    }
}

/*
 * A WPF control holding a period as a string and offering increment and decrement handlers that
 * step it through the Period type. Each step parses the current string, applies the type's ++ or
 * -- operator, converts the result back with AsString and stores it in the Period dependency
 * property. PeriodChanged reports the direction of each step. PeriodLostFocus reports a text box
 * that loses focus while holding text different from Period.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.QRLib.Data;

namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// Interaction logic for UpDownPeriodControl.xaml
    /// </summary>
    internal partial class UpDownPeriodControl : UserControl
    {
        /// <summary>
        /// Registered without metadata, so Period is null until it is set or bound.
        /// </summary>
        public static readonly DependencyProperty PeriodProperty = DependencyProperty.Register("Period", typeof(string), typeof(UpDownPeriodControl));

        /// <summary>
        /// Public delegate fields rather than events, so any holder can replace or invoke them; a
        /// null field means no listener, and the Raise helpers then do nothing.
        /// </summary>
        public EventHandler<PeriodEventArgs> PeriodChanged;
        public EventHandler<EventArgs> PeriodLostFocus;


        public class PeriodEventArgs : EventArgs
        {
            public enum Operation
            {
                Decrement,
                Increment,
            };

            public Operation operation { get; set; }
        }

        public UpDownPeriodControl()
        {
            InitializeComponent();
        }
        void RaisePeriodChanged(PeriodEventArgs args)
        {
            if (PeriodChanged != null)
                PeriodChanged(this, args);
        }

        void RaisePeriodLostFocus(EventArgs args)
        {
            if (PeriodLostFocus != null)
                PeriodLostFocus(this, args);
        }

        /// <summary>
        /// These private overloads only compute the stepped string through the ref argument and
        /// leave the Period property untouched; sender and the event args are not used.
        /// </summary>
        void OnInc(object sender, RoutedEventArgs routedEventArgs, ref string _period)
        {
            Period period = new Period(_period);
            _period = (++period).AsString();
        }

        void OnDec(object sender, RoutedEventArgs routedEventArgs, ref string _period)
        {
            Period period = new Period(_period);
            _period = (--period).AsString();
        }

        public void OnInc(object sender, RoutedEventArgs routedEventArgs)
        {
            var orgPeriod = Period;
            OnInc(sender, routedEventArgs, ref orgPeriod);
            // PeriodChanged is raised before the new value is stored, so a handler that reads
            // Period still sees the old value.
            RaisePeriodChanged(new PeriodEventArgs { operation = UpDownPeriodControl.PeriodEventArgs.Operation.Increment });
            Period = orgPeriod;
        }

        public void OnDec(object sender, RoutedEventArgs routedEventArgs)
        {
            var orgPeriod = Period;
            OnDec(sender, routedEventArgs, ref orgPeriod);
            RaisePeriodChanged(new PeriodEventArgs { operation = UpDownPeriodControl.PeriodEventArgs.Operation.Decrement });
            Period = orgPeriod;
        }

        public void OnLostFocus(object sender, RoutedEventArgs routedEventArgs)
        {
            // Expects the event source to be a TextBox. The notification fires only when the box
            // text differs from Period, meaning the user typed something that Period does not hold
            // yet.
            var textBox = routedEventArgs.Source as TextBox;
            if (Period != textBox.Text)
                RaisePeriodLostFocus(EventArgs.Empty);
        }
        
        public string Period
        {
            get { return (string)GetValue(PeriodProperty); }
            set { SetValue(PeriodProperty, value); }
        }
    }
}

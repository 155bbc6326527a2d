/*
 * Trigger that invokes its actions once the pointer has stayed outside the associated element for
 * Delay. Leaving starts a dispatcher timer, re-entering stops it, and the timer's tick fires the
 * actions and then stops the timer.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public class MouseLeaveTrigger : System.Windows.Interactivity.TriggerBase<UIElement>
    {
        public static readonly DependencyProperty DelayProperty =
            DependencyProperty.Register("Delay", typeof(TimeSpan),
                typeof(MouseLeaveTrigger), new FrameworkPropertyMetadata(TimeSpan.FromMilliseconds(500),
                    (d, e) => ((MouseLeaveTrigger)d).OnDelayChanged(e)));

        private readonly DispatcherTimer _Timer;

        public TimeSpan Delay
        {
            get { return (TimeSpan)GetValue(DelayProperty); }
            set { SetValue(DelayProperty, value); }
        }

        public MouseLeaveTrigger()
        {
            // The constructor overload that takes a callback starts the timer immediately, so it
            // is stopped at once. Delay here is still the 500 ms default because no value can have
            // been set yet.
            _Timer = new DispatcherTimer(Delay, DispatcherPriority.Normal, OnTimerFired, Dispatcher);
            _Timer.Stop();
        }

        protected override void OnAttached()
        {
            base.OnAttached();

            AssociatedObject.MouseLeave += OnMouseLeave;
            AssociatedObject.MouseEnter += OnMouseEnter;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();

            _Timer.Stop();

            AssociatedObject.MouseEnter -= OnMouseEnter;
            AssociatedObject.MouseLeave -= OnMouseLeave;
        }

        private void OnDelayChanged(DependencyPropertyChangedEventArgs e)
        {
            // Keeps the interval in step with later Delay changes, including XAML or bound values
            // applied after construction.
            _Timer.Interval = Delay;
        }

        private void OnMouseEnter(object sender, MouseEventArgs e)
        {
            _Timer.Stop();
        }

        private void OnMouseLeave(object sender, MouseEventArgs e)
        {
            _Timer.Start();
        }

        private void OnTimerFired(object sender, EventArgs e)
        {
            InvokeActions(null);
            // Stopping after the tick gives one invocation per leave instead of one every
            // interval.
            _Timer.Stop();
        }
    }
}

// Stand-in for the WPF toolkit's extended controls (WPFToolkit.Extended), which no registry serves:
// number spinners (the shape tools' spacing, grid rows and columns): Value stepped by Increment (Step
// where the view names it so), kept at or above Minimum, shown as Text in FormatString.
namespace Microsoft.Windows.Controls
{
    using System;
    using System.Windows;

    public abstract class UpDownBase<T> : Spinner where T : struct, IComparable<T>, IFormattable
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value), typeof(T?), typeof(UpDownBase<T>),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((UpDownBase<T>)d).ShowValue()));
        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register(nameof(Minimum), typeof(T?), typeof(UpDownBase<T>));
        public static readonly DependencyProperty IncrementProperty = DependencyProperty.Register(nameof(Increment), typeof(T?), typeof(UpDownBase<T>));
        public static readonly DependencyProperty FormatStringProperty = DependencyProperty.Register(nameof(FormatString), typeof(string), typeof(UpDownBase<T>),
            new PropertyMetadata(string.Empty, (d, e) => ((UpDownBase<T>)d).ShowValue()));
        /// <summary>
        /// Text here is only written from Value. Typing into it does not parse it back into Value,
        /// whereas the toolkit's spinner converts edited text into a value.
        /// </summary>
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(nameof(Text), typeof(string), typeof(UpDownBase<T>),
            new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public T? Value { get => (T?)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
        public T? Minimum { get => (T?)GetValue(MinimumProperty); set => SetValue(MinimumProperty, value); }
        public T? Increment { get => (T?)GetValue(IncrementProperty); set => SetValue(IncrementProperty, value); }
        public T? Step { get => Increment; set => Increment = value; }
        public string FormatString { get => (string)GetValue(FormatStringProperty); set => SetValue(FormatStringProperty, value); }
        public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value); }

        protected abstract T Add(T value, T increment, bool decrease);

        protected abstract T DefaultIncrement { get; }

        protected override void OnSpin(SpinEventArgs e)
        {
            var next = Add(Value ?? default(T), Increment ?? DefaultIncrement, e.Direction == SpinDirection.Decrease);
            // Spinning is held only at Minimum here. This stub has no Maximum, which the toolkit's
            // numeric spinners also have.
            Value = Minimum.HasValue && next.CompareTo(Minimum.Value) < 0 ? Minimum.Value : next;
            base.OnSpin(e);
        }

        private void ShowValue()
        {
            Text = Value?.ToString(string.IsNullOrEmpty(FormatString) ? null : FormatString, null) ?? string.Empty;
            Content = Text;
        }
    }

    public class DoubleUpDown : UpDownBase<double>
    {
        protected override double DefaultIncrement => 1.0;

        protected override double Add(double value, double increment, bool decrease) => decrease ? value - increment : value + increment;
    }

    public class IntegerUpDown : UpDownBase<int>
    {
        protected override int DefaultIncrement => 1;

        protected override int Add(int value, int increment, bool decrease) => decrease ? value - increment : value + increment;
    }
}

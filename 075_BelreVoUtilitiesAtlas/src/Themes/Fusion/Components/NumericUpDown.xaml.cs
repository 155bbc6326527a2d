using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.Utilities.Atlas.Themes.Fusion.Components
{
    /// <summary>
    ///     Interaction logic for NumericUpDown.xaml
    /// </summary>
    public partial class NumericUpDown : UserControl
    {
        /// <summary>
        ///     The value property
        /// </summary>
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register(nameof(Value),
                                        typeof(double),
                                        typeof(NumericUpDown),
                                        new FrameworkPropertyMetadata(0.0,
                                                                      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                      OnValueChanged,
                                                                      CoerceValue)
                                       );

        /// <summary>
        ///     The minimum property
        /// </summary>
        public static readonly DependencyProperty MinimumProperty =
            DependencyProperty.Register(nameof(Minimum),
                                        typeof(double),
                                        typeof(NumericUpDown),
                                        new PropertyMetadata(double.NegativeInfinity, OnMinimumMaximumChanged)
                                       );

        /// <summary>
        ///     The maximum property
        /// </summary>
        public static readonly DependencyProperty MaximumProperty =
            DependencyProperty.Register(nameof(Maximum),
                                        typeof(double),
                                        typeof(NumericUpDown),
                                        new PropertyMetadata(double.PositiveInfinity, OnMinimumMaximumChanged)
                                       );

        /// <summary>
        ///     The step property
        /// </summary>
        public static readonly DependencyProperty StepProperty =
            DependencyProperty.Register(nameof(Step),
                                        typeof(double),
                                        typeof(NumericUpDown),
                                        new PropertyMetadata(0.1)
                                       );

        /// <summary>
        ///     The decimal places property
        /// </summary>
        public static readonly DependencyProperty DecimalPlacesProperty =
            DependencyProperty.Register(nameof(DecimalPlaces),
                                        typeof(int),
                                        typeof(NumericUpDown),
                                        new PropertyMetadata(2, OnDecimalPlacesChanged)
                                       );

        /// <summary>
        /// Holds the last value accepted from a commit, step or external set; CommitOrRevertValue
        /// restores it when the typed text does not parse or falls outside Minimum and Maximum.
        /// </summary>
        private double _lastValidValue;
        /// <summary>
        /// True only while UpdateTextBoxText rewrites the text, so OnValueChanged and
        /// CommitOrRevertValue do not react to the control's own edits.
        /// </summary>
        private bool   _isUpdatingText;

        /// <summary>
        ///     Initializes a new instance of the <see cref="NumericUpDown" /> class.
        /// </summary>
        public NumericUpDown()
        {
            InitializeComponent();
            // Value is still the 0.0 default here, so the text box first shows "0.00" with the
            // default two decimal places.
            _lastValidValue = Value;
            UpdateTextBoxText();
        }

        /// <summary>
        ///     The value
        /// </summary>
        public double Value
        {
            get => (double)GetValue(ValueProperty);
            set => SetValue(ValueProperty, value);
        }

        /// <summary>
        ///     The minimum
        /// </summary>
        public double Minimum
        {
            get => (double)GetValue(MinimumProperty);
            set => SetValue(MinimumProperty, value);
        }

        /// <summary>
        ///     The maximum
        /// </summary>
        public double Maximum
        {
            get => (double)GetValue(MaximumProperty);
            set => SetValue(MaximumProperty, value);
        }

        /// <summary>
        ///     The step
        /// </summary>
        public double Step
        {
            get => (double)GetValue(StepProperty);
            set => SetValue(StepProperty, value);
        }

        /// <summary>
        ///     The decimal places
        /// </summary>
        public int DecimalPlaces
        {
            get => (int)GetValue(DecimalPlacesProperty);
            set => SetValue(DecimalPlacesProperty, value);
        }

        /// <summary>
        /// Clamps first, then rounds. With Minimum 0, Maximum 10 and DecimalPlaces 2, an input of
        /// 12.345 becomes 10, and 3.14159 becomes 3.14. Math.Round throws for DecimalPlaces outside
        /// 0 to 15.
        /// </summary>
        private static object CoerceValue(DependencyObject d, object baseValue)
        {
            var control = (NumericUpDown)d;
            var value   = (double)baseValue;

            // If Minimum is greater than Maximum, Math.Max wins and the result is Minimum.
            value = Math.Max(control.Minimum, Math.Min(control.Maximum, value));
            value = Math.Round(value, control.DecimalPlaces);

            return value;
        }

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var control = (NumericUpDown)d;

            // Skips the resync while the control is writing its own text, so the update does not
            // re-enter.
            if (control._isUpdatingText)
            {
                return;
            }

            control._lastValidValue = control.Value;
            control.UpdateTextBoxText();
        }

        private static void OnMinimumMaximumChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Reapplies CoerceValue so an existing Value moves inside the new limits.
            d.CoerceValue(ValueProperty);
        }

        private static void OnDecimalPlacesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var control = (NumericUpDown)d;

            // Coerces first so the value is rounded to the new precision before the text is
            // formatted from it.
            d.CoerceValue(ValueProperty);
            control.UpdateTextBoxText();
        }

        /// <summary>
        ///     Event handler for the Decrease button click event.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The event data.</param>
        /// <remarks>
        ///     Decreases the value by one step, commits the text box value first if modified, and ensures
        ///     correct focus and caret positioning.
        /// </remarks>
        private void DecreaseButton_Click(object sender, RoutedEventArgs e)
        {
            // Commits any typed text before stepping, so the step applies to what the user sees
            // and not to a stale Value.
            CommitTextBoxValue();
            ChangeValue(-Step);
            SetFocusAndCaret();
        }

        /// <summary>
        ///     Event handler for the Increase button click event.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The event data.</param>
        /// <remarks>
        ///     Increases the value by one step, commits the text box value first if modified, and ensures
        ///     correct focus and caret positioning.
        /// </remarks>
        private void IncreaseButton_Click(object sender, RoutedEventArgs e)
        {
            CommitTextBoxValue();
            ChangeValue(Step);
            SetFocusAndCaret();
        }

        /// <summary>
        ///     Sets focus to the number input text box and moves the caret(cursor) to the end of the text.
        /// </summary>
        private void SetFocusAndCaret()
        {
            NumberInputTextBox.Focus();
            NumberInputTextBox.CaretIndex = NumberInputTextBox.Text.Length;
        }

        /// <summary>
        ///     Changes the value by the specified delta (positive or negative).
        /// </summary>
        /// <param name="delta">The amount to change the value by.</param>
        /// <remarks>
        ///     Updates the last valid value after the change; if the result is out of range, the change may be clamped.
        /// </remarks>
        private void ChangeValue(double delta)
        {
            // The setter goes through CoerceValue, so stepping past a limit stops at the limit and
            // the result is rounded to DecimalPlaces.
            Value           += delta;
            _lastValidValue =  Value;
        }

        /// <summary>
        ///     Attempts to parse the text box value and updates the control's value accordingly if successful.
        ///     No changes are made if the parsing fails.
        /// </summary>
        private void CommitTextBoxValue()
        {
            // Parsing uses the current culture. There is no range check here because coercion
            // clamps the value. Text that does not parse is left as it is.
            if (double.TryParse(NumberInputTextBox.Text, out var value))
            {
                Value           = value;
                _lastValidValue = Value;
            }
        }

        /// <summary>
        ///     Updates the text box to display the current value formatted according to the decimal places.
        /// </summary>
        /// <remarks>Temporarily flags that the text is being updated to avoid feedback loops.</remarks>
        private void UpdateTextBoxText()
        {
            _isUpdatingText = true;

            // DecimalPlaces 3 gives the format "0.000", so 2.5 is shown as "2.500". Zero or less
            // gives "0", which shows whole numbers.
            var format = DecimalPlaces > 0 ? "0." + new string('0', DecimalPlaces) : "0";
            // Formats with the current culture, matching the culture-sensitive parsing elsewhere.
            NumberInputTextBox.Text = Value.ToString(format);

            _isUpdatingText = false;
        }

        private void NumberInputTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Up and Down keys are being handled here because the text box's built-in behavior
            // is to move the caret, not to increment/decrement the value.
            if (e.Key == Key.Up)
            {
                // Up and Down reuse the button handlers, so a pending edit is committed before
                // stepping, the same as a click.
                IncreaseButton_Click(sender, e);
                e.Handled = true;

                return;
            }

            if (e.Key == Key.Down)
            {
                DecreaseButton_Click(sender, e);
                e.Handled = true;

                return;
            }

            // Check for the enter key and handle it presses
            if (e.Key == Key.Return || e.Key == Key.Enter)
            {
                // Enter commits like losing focus. Handling it stops the key from going on to
                // parent controls.
                CommitOrRevertValue();
                e.Handled = true;
            }
        }

        /// <summary>
        ///     Commits the value in the text box if it is valid and within the allowed range, or reverts to the last valid value
        ///     if invalid.
        /// </summary>
        /// <remarks>
        ///     Does nothing if the text box update was initiated by the control itself
        ///     to avoid unnecessary reversion.
        /// </remarks>
        private void CommitOrRevertValue()
        {
            if (_isUpdatingText)
            {
                return;
            }

            // Unlike CommitTextBoxValue, out-of-range text is rejected here and reverted rather
            // than clamped.
            if (double.TryParse(NumberInputTextBox.Text, out var value) && IsValueInRange(value))
            {
                Value           = value;
                _lastValidValue = Value;

                return;
            }

            // Also rewrites the text, because Value may be unchanged and then OnValueChanged would
            // not refresh the box.
            Value = _lastValidValue;
            UpdateTextBoxText();
        }

        private void NumberInputTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            CommitOrRevertValue();
        }

        private bool IsValueInRange(double value)
        {
            return value >= Minimum && value <= Maximum;
        }

        private void NumberInputTextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Checks the text as it would be after the keystroke replaces the current selection,
            // not the single character alone.
            var combinedText = GetCombinedText(e.Text);

            // Do not block partial inputs like typing "-" at the start.
            if (IsPartialInput(combinedText))
            {
                // Lone "-", "." or "-." do not parse but must be allowed so that values like
                // "-0.5" can be typed.
                return;
            }

            // Block input if it's not parsable as a double and not a partial input. The range is not
            // checked per keystroke, because intermediate text such as the first digit of an
            // in-range value may lie outside it. CommitOrRevertValue checks the range.
            e.Handled = !double.TryParse(combinedText, out _);
        }

        private void NumberInputTextBox_Pasting(object sender, DataObjectPastingEventArgs e)
        {
            // Non-text clipboard data is always rejected.
            if (!e.DataObject.GetDataPresent(typeof(string)))
            {
                e.CancelCommand();

                return;
            }

            var pastedText   = (string)e.DataObject.GetData(typeof(string));
            var combinedText = GetCombinedText(pastedText);

            // A paste is accepted only if the whole resulting text parses and lies within the
            // range. Partial inputs are not allowed here.
            if (!double.TryParse(combinedText, out var value) || !IsValueInRange(value))
            {
                e.CancelCommand();
            }
        }

        private string GetCombinedText(string textToInsert)
        {
            // Text before the selection. Text after the selection follows. Together they give the
            // text with the selection replaced.
            var      part1 = NumberInputTextBox.Text.Substring(0, NumberInputTextBox.SelectionStart);
            var      part2 = NumberInputTextBox.Text.Substring(NumberInputTextBox.SelectionStart + NumberInputTextBox.SelectionLength);
            var combinedText = part1 + textToInsert + part2;

            return combinedText;
        }

        private static bool IsPartialInput(string text)
        {
            // Matching is exact and ordinal, so "+" or a comma decimal separator is not treated as
            // a partial input.
            return new List<string> { "-", ".", "-." }.Any(partial => text.Equals(partial));
        }
    }
}

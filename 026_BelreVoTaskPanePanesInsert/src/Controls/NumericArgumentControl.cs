/*
 * Provides a numeric text box with up and down buttons whose committed value is clamped to
 * MinValue..MaxValue and pushed into an ArgumentInstanceViewModel taken from the DataContext. The
 * buttons, the Return key, losing focus and a new Default value all go through UpdateSource, which
 * clamps the text and writes the view model. The value written to the view model also gets the
 * definition's IncrementingOffset added, so it can differ from the displayed text. MinValue,
 * MaxValue and Step are registered without metadata, so each starts at 0 until it is set.
 */
namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    using BelreVo.TaskPane.Lib;
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    /// <summary>Interaction logic for NumericArgumentControl.xaml.</summary>
    public partial class NumericArgumentControl : UserControl
    {
        #region Static Read-only Fields

        /// <summary>The max value dependency property.</summary>
        public static readonly DependencyProperty MaxValueProperty = DependencyProperty.Register(
            name:         "MaxValue",
            propertyType: typeof(int),
            ownerType:    typeof(NumericArgumentControl));

        /// <summary>The min value dependency property.</summary>
        public static readonly DependencyProperty MinValueProperty = DependencyProperty.Register(
            name:         "MinValue",
            propertyType: typeof(int),
            ownerType:    typeof(NumericArgumentControl));

        /// <summary>The step dependency property.</summary>
        public static readonly DependencyProperty StepProperty = DependencyProperty.Register(
            name:         "Step",
            propertyType: typeof(double),
            ownerType:    typeof(NumericArgumentControl));

        /// <summary>Expose the Default value of the control.</summary>
        public static readonly DependencyProperty DefaultProperty = DependencyProperty.Register(
            name:         "Default",
            propertyType: typeof(string),
            ownerType:    typeof(NumericArgumentControl),
            typeMetadata: new PropertyMetadata(OnDefaultChanged));

        #endregion

        #region Constructors and Destructors

        /// <summary>Initializes a new instance of the <see cref="NumericArgumentControl" /> class.</summary>
        public NumericArgumentControl()
        {
            // Creates the named ValueText element that every handler below reads and writes.
            this.InitializeComponent();
        }

        #endregion

        #region Public Properties

        /// <summary>Gets or sets the max value.</summary>
        public int MaxValue
        {
            get => (int)this.GetValue(MaxValueProperty);
            set => this.SetValue(MaxValueProperty, value);
        }

        /// <summary>Gets or sets the min value.</summary>
        public int MinValue
        {
            get => (int)this.GetValue(MinValueProperty);
            set => this.SetValue(MinValueProperty, value);
        }

        /// <summary>Gets or sets the numeric step.</summary>
        public double Step
        {
            get => (double)this.GetValue(StepProperty);
            set => this.SetValue(StepProperty, value);
        }

        /// <summary>Sets the default value.</summary>
        public string Default
        {
            // The setter is the only accessor, so a Default set in XAML or by a binding reaches
            // here through OnDefaultChanged. The new text is committed at once, as if the user had
            // typed it.
            set
            {
                this.ValueText.Text = value;
                this.UpdateSource();
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Forwards a changed Default dependency property value to the CLR setter, which places the
        /// text in ValueText and commits it.
        /// </summary>
        private static void OnDefaultChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((NumericArgumentControl)d).Default = (string)e.NewValue;
        }

        private void DownButtonClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Text that does not parse is reset to 0 instead of stepped. For example, "abc"
                // becomes "0", while "5" with Step 1 becomes "4" before clamping.
                if (!double.TryParse(this.ValueText.Text, out var result))
                {
                    result = 0.0;
                }
                else
                {
                    result -= this.Step;
                }

                this.ValueText.Text = result.ToString();
                // Clamping happens after the step, so stepping below MinValue shows MinValue.
                this.UpdateSource();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        private void UpButtonClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same as the down button but adds Step. For example, with MaxValue 10, "10"
                // stepped by 1 becomes "11" and is then clamped back to "10".
                if (!double.TryParse(this.ValueText.Text, out var result))
                {
                    result = 0.0;
                }
                else
                {
                    result += this.Step;
                }

                this.ValueText.Text = result.ToString();
                this.UpdateSource();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex.Message);
            }
        }

        private void ValueCombo_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Only Return commits typed text. Other keys leave the view model unchanged until
                // focus is lost.
                if (e.Key == Key.Return)
                {
                    this.UpdateSource();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void ValueCombo_LostFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                this.UpdateSource();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Commits the current text. A value above MaxValue is replaced by MaxValue, and one below
        /// MinValue by MinValue, both in the text box and in the committed number.
        /// </summary>
        private void UpdateSource()
        {
            // ValueText can still be null if Default is applied before InitializeComponent has
            // built the named elements.
            if (this.ValueText != null)
            {
                // If parsing fails, number keeps its default of 0. The text is left as typed, and
                // 0 plus the offset is what reaches the view model.
                if (double.TryParse(this.ValueText.Text, out var number))
                {
                    if (number > this.MaxValue)
                    {
                        number = this.MaxValue;
                        this.ValueText.Text = this.MaxValue.ToString();
                    }
                    else if (number < this.MinValue)
                    {
                        number = this.MinValue;
                        this.ValueText.Text = this.MinValue.ToString();
                    }
                }

                if (this.DataContext is ViewModels.ArgumentInstanceViewModel viewModel)
                {
                    // The offset changes only the stored value, not the text. For example, Min 1
                    // and Max 10 with text "12" shows "10" and, with an offset of 1, stores "11".
                    number += viewModel.Definition.IncrementingOffset;
                    viewModel.CurrentValue = number.ToString();
                }
            }
        }
        #endregion
    }
}

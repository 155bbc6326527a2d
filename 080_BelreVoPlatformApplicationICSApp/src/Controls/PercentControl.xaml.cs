/*
 * Backs a transparency picker. The bindable SelectedPercent holds the chosen value, and the
 * private PercentOptions list holds the percentages from 0 to 100 that can be chosen.
 * PercentIncrement is coerced to at least 1 before its change callback runs, so the generated list
 * never steps by zero or a negative amount. Whenever the coerced increment actually changes,
 * PercentOptions is rebuilt from it. The options for the default increment are built at
 * registration time, which is why PercentOptionsProperty must be registered after
 * PercentIncrementProperty.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Control for selecting transparency percentage.
    /// </summary>
    public partial class PercentControl : UserControl
    {
        #region States & Variables

        // Dependency Properties
        public static readonly DependencyProperty LabelProperty = DependencyProperty.Register("Label", typeof(string), typeof(PercentControl), new FrameworkPropertyMetadata("Transparency:"));
        /// <summary>
        /// Defaults to the literal "Transparency:", so callers only set this to relabel the picker.
        /// </summary>
        public string Label
        {
            get { return (string)GetValue(LabelProperty); }
            set { SetValue(LabelProperty, value); }
        }

        // PercentIncrement is the increment between each item in PercentOptions
        public static readonly DependencyProperty PercentIncrementProperty = DependencyProperty.Register("PercentIncrement", typeof(int), typeof(PercentControl), new FrameworkPropertyMetadata(5, OnPercentIncrementChanged, CoercePercentIncrement));
        public int PercentIncrement
        {
            get { return (int)GetValue(PercentIncrementProperty); }
            set { SetValue(PercentIncrementProperty, value); }
        }

        // Computed from the PercentIncrement, which itself is assigned by a higher context.
        // N.B.: placing the registration after the dependent property registration to appease the compiler
        private static readonly DependencyProperty PercentOptionsProperty = DependencyProperty.Register("PercentOptions", typeof(IEnumerable<int>), typeof(PercentControl), new FrameworkPropertyMetadata(GeneratePercentOptions((int)PercentIncrementProperty.DefaultMetadata.DefaultValue)));
        /// <summary>
        /// Private, so callers cannot set the list; it can only change through
        /// OnPercentIncrementChanged.
        /// </summary>
        private IEnumerable<int> PercentOptions
        {
            get { return (IEnumerable<int>)GetValue(PercentOptionsProperty); }
            set { SetValue(PercentOptionsProperty, value); }
        }

        public static readonly DependencyProperty SelectedPercentProperty = DependencyProperty.Register("SelectedPercent", typeof(int), typeof(PercentControl), new FrameworkPropertyMetadata(0)
        {
            // Allow binding back to view model
            BindsTwoWayByDefault = true
        });
        /// <summary>
        /// Not coerced against PercentOptions, so a bound value that is not a multiple of the
        /// increment is kept as given.
        /// </summary>
        public int SelectedPercent
        {
            get { return (int)GetValue(SelectedPercentProperty); }
            set { SetValue(SelectedPercentProperty, value); }
        }

        #endregion

        #region Constructors

        public PercentControl()
        {
            InitializeComponent();
        }

        #endregion

        #region Property Changed Callbacks & Related Methods

        /// <summary>
        /// Turns any base value into a usable step. Null converts to 0 and becomes 1; -3 becomes 1;
        /// 7.6 converts to 8. A non-numeric string, or a value too large for an int, throws inside
        /// Convert.ToInt32, and the exception is swallowed so the default of 5 is returned instead.
        /// </summary>
        private static object CoercePercentIncrement(DependencyObject dependencyObject, object baseValue)
        {
            // Default value is 5, used when parsing a non-numeric value
            var value = (int)PercentIncrementProperty.DefaultMetadata.DefaultValue;
            try
            {
                value = Math.Max(1, Convert.ToInt32(baseValue));
            }
            catch (Exception) { }
            return value;
        }

        /// <summary>
        /// Runs only after coercion, so value is always at least 1. The stored object is a lazy
        /// iterator, which is rebuilt each time the increment changes.
        /// </summary>
        private static void OnPercentIncrementChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs dependencyPropertyChangedEventArgs)
        {
            var value = (int)dependencyPropertyChangedEventArgs.NewValue;
            dependencyObject.SetValue(PercentOptionsProperty, GeneratePercentOptions(value));
        }

        /// <summary>
        /// Lazy sequence: nothing is computed until it is enumerated, and each enumeration runs the
        /// loop again. For an increment of 30 it yields 0, 30, 60, 90 and then 100; for 25 it
        /// yields 0, 25, 50, 75, 100 with no extra entry.
        /// </summary>
        private static IEnumerable<int> GeneratePercentOptions(int percentIncrement)
        {
            Contract.Requires(percentIncrement > 0);

            for (int percent = 0; percent <= 100; percent += percentIncrement)
            {
                yield return percent;
            }

            // Fill out any partial increment up to fully transparent
            var lastAllowedPercent = percentIncrement * (100 / percentIncrement);
            if (lastAllowedPercent < 100)
            {
                yield return 100;
            }
        }

        #endregion
    }
}

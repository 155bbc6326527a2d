namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Windows;
    using System.Windows.Controls;

    using BelreVo.Platform.Application.ICS.Model.Drawings;

    /// <summary>Interaction logic for DecimalPrecisionControl.xaml</summary>
    public partial class DecimalPrecisionControl : UserControl
    {
        /// <summary>
        /// Identifies the <see cref="Label"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty LabelProperty = DependencyProperty.Register(
            "Label",
            typeof(string),
            typeof(DecimalPrecisionControl),
            new FrameworkPropertyMetadata("Decimal Places:"));

        /// <summary>
        /// Identifies the <see cref="MaxPrecision"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty MaxPrecisionProperty = DependencyProperty.Register(
            "MaxPrecision",
            typeof(int),
            typeof(DecimalPrecisionControl),
            new FrameworkPropertyMetadata(
                6,
                OnMaxPrecisionChanged,
                CoerceMaxPrecision));

        /// <summary>
        /// Identifies the <see cref="SelectedPrecision"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty SelectedPrecisionProperty = DependencyProperty.Register(
            "SelectedPrecision",
            typeof(DecimalPrecision),
            typeof(DecimalPrecisionControl),
            new FrameworkPropertyMetadata(DecimalPrecision.CreateAutomaticPrecision()) { BindsTwoWayByDefault = true });

        /// <summary>
        /// Identifies the <see cref="PrecisionOptions"/> dependency property.
        /// </summary>
        private static readonly DependencyProperty PrecisionOptionsProperty = DependencyProperty.Register(
            "PrecisionOptions",
            typeof(IEnumerable<DecimalPrecision>),
            typeof(DecimalPrecisionControl),
            new FrameworkPropertyMetadata(GeneratePrecisionOptions((int)MaxPrecisionProperty.DefaultMetadata.DefaultValue, includeAutomatic: true)));

        /// <summary>Initializes a new instance of the <see cref="DecimalPrecisionControl"/> class.</summary>
        public DecimalPrecisionControl()
        {
            // Loads the XAML, which binds the label, options and selection to this instance
            // through ElementName=Root, so these bindings only work after this call.
            this.InitializeComponent();
        }

        /// <summary>Gets or sets the label of the control.</summary>
        /// <value>The label of the control.</value>
        public string Label
        {
            get { return (string)this.GetValue(LabelProperty); }
            set { this.SetValue(LabelProperty, value); }
        }

        /// <summary>Gets or sets the maximum number of non-automatic precisions to generate options for.</summary>
        /// <value>The maximum number of non-automatic precisions to generate options for.</value>
        public int MaxPrecision
        {
            get { return (int)this.GetValue(MaxPrecisionProperty); }
            set { this.SetValue(MaxPrecisionProperty, value); }
        }

        /// <summary>Gets or sets the selected decimal precision.</summary>
        /// <value>The selected decimal precision.</value>
        public DecimalPrecision SelectedPrecision
        {
            get { return (DecimalPrecision)this.GetValue(SelectedPrecisionProperty); }
            set { this.SetValue(SelectedPrecisionProperty, value); }
        }

        /// <summary>Gets or sets the available precision options.</summary>
        /// <value>The available precision options.</value>
        public IEnumerable<DecimalPrecision> PrecisionOptions
        {
            get { return (IEnumerable<DecimalPrecision>)this.GetValue(PrecisionOptionsProperty); }
            set { this.SetValue(PrecisionOptionsProperty, value); }
        }

        /// <summary>Generates the precision options including the maximum including automatic if requested.</summary>
        /// <param name="maxDecimalPrecision">The maximum decimal precision.</param>
        /// <param name="includeAutomatic">if set to <c>true</c> [include automatic].</param>
        /// <returns>An enumeration of the generated decimal precision options.</returns>
        [Pure]
        private static IEnumerable<DecimalPrecision> GeneratePrecisionOptions(int maxDecimalPrecision, bool includeAutomatic)
        {
            // The result is never null. With the automatic option it always has at least one item,
            // even when maxDecimalPrecision is negative and the loop adds nothing.
            Contract.Ensures(Contract.Result<IEnumerable<DecimalPrecision>>() != null);

            // Automatic goes first, so the combo box lists it above the fixed precisions.
            if (includeAutomatic)
            {
                yield return DecimalPrecision.CreateAutomaticPrecision();
            }

            // The bound is inclusive, so a maximum of 6 gives 7 fixed options (0 to 6), plus
            // automatic for 8 items.
            for (int i = 0; i <= maxDecimalPrecision; i++)
            {
                // The sequence is lazy and runs again each time it is enumerated, so each pass
                // builds new DecimalPrecision instances. Selection in the combo box then depends
                // on how DecimalPrecision compares for equality.
                yield return DecimalPrecision.CreateDefinedPrecision(i);
            }
        }
        
        /// <summary>Coerces the MaxPrecision property.</summary>
        /// <param name="dependencyObject">The dependency object that owns the MaxPrecision property.</param>
        /// <param name="baseValue">The unchecked base value being coerced.</param>
        /// <returns>The coerced value.</returns>
        private static object CoerceMaxPrecision(DependencyObject dependencyObject, object baseValue)
        {
            // Starts from the registered default, 6, so any value that cannot be converted falls
            // back to it and never throws into the property system.
            int value = (int)MaxPrecisionProperty.DefaultMetadata.DefaultValue;
            try
            {
                // Convert.ToInt32 rounds non-integer numbers and parses numeric strings. A null
                // base value gives 0, not the default.
                value = Convert.ToInt32(baseValue);
            }
            catch (Exception)
            {
            }

            // No lower bound is applied, so a negative value passes through and leaves only the
            // automatic option.
            return value;
        }

        /// <summary>Handles changes to the MaxPrecision property.</summary>
        /// <param name="dependencyObject">The DependencyObject on which the property has changed value.</param>
        /// <param name="dependencyPropertyChangedEventArgs">Event data that is issued by any event that tracks changes to the effective value of this property.</param>
        private static void OnMaxPrecisionChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs dependencyPropertyChangedEventArgs)
        {
            // Runs with the coerced value, so the options always match what MaxPrecision reports.
            // It does not run when coercion leaves the value unchanged.
            int maxPrecision = (int)dependencyPropertyChangedEventArgs.NewValue;
            // Replaces the options for this instance only; the static default list stays in place
            // for other instances. The current SelectedPrecision is not checked against the new
            // list.
            dependencyObject.SetValue(PrecisionOptionsProperty, GeneratePrecisionOptions(maxPrecision, true));
        }
    }
}

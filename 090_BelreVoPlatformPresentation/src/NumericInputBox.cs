/*
 * A WPF control that edits a decimal through a templated TextBox and keeps the typed text, a
 * formatted string and the decimal Value in step. The text box's Text is bound two-way to the
 * internal string property ValueInternal. A validation rule checks each raw entry, sets State, and
 * lets through only empty text or numeric text inside Min..Max. Coercion then re-renders the
 * accepted text with FormatString, and the change handler writes the parsed number to Value.
 * Changes to Value flow back the other way, refreshing FormattedValue, rewriting the text box and
 * raising ValueChanged. Up and Down keys, with or without Shift, run routed commands that add Step
 * or ShiftStep to the raw text or subtract it from that text.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace BelreVo.Platform.Presentation
{
  /// <summary>
  /// A textbox that can be used to input and validate numeric values
  /// </summary>
  [TemplatePart(Name = "PART_TextBox", Type = typeof (TextBox))]
  public class NumericInputBox : Control
  {

    #region DependencyProperties

    #region FormatString
    /// <summary>
    /// Format passed to decimal.ToString for Value, ValueInternal and the displayed text; null
    /// gives the general format.
    /// </summary>
    public static readonly DependencyProperty FormatStringProperty =
      DependencyProperty.Register("FormatString", typeof (string), typeof (NumericInputBox),
      new PropertyMetadata(null, OnFormatStringChanged));

    /// <summary>
    /// Re-coercion alone only changes ValueInternal; the following source update pushes the current
    /// text through the binding again, so validation and State are re-evaluated under the new
    /// format.
    /// </summary>
    private static void OnFormatStringChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      var ui = (NumericInputBox) d;
      ui.CoerceValue(_valueInternalProperty);//Need control to update when string format is changed.
      ui.UpdateTemplatePartBindingSource();
    }
    #endregion FormatString

    #region DefaultValue
    /// <summary>
    /// Value used when the text box is emptied; CoerceDefaultValue clamps it into Min..Max, e.g.
    /// DefaultValue 50 with Max 20 is stored as 20.
    /// </summary>
    public static readonly DependencyProperty DefaultValueProperty =
      DependencyProperty.Register("DefaultValue", typeof (decimal), typeof (NumericInputBox), new FrameworkPropertyMetadata(decimal.Zero, OnDefaultValueChanged, CoerceDefaultValue));

    private static void OnDefaultValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      ((NumericInputBox) d).CoerceValue(_valueInternalProperty); //Needed to update ValueInternalProperty to use new default value.
    }
    #endregion DefaultValue

    #region ValueInternal
    /// <summary>
    /// This property is used to validate user input from the textbox.  We use this internally and keep Value
    /// pure so that external bindings don't get a badly formatted value i.e. " 4.45" instead of "4.45"
    /// </summary>
    private static readonly DependencyProperty _valueInternalProperty =
      DependencyProperty.Register("ValueInternal", typeof(string), typeof(NumericInputBox), new FrameworkPropertyMetadata(null, OnValueInternalChanged, CoerceValueInternal));

    /// <summary>
    /// Runs after CoerceValueInternal, so the new value is a string produced from a decimal with
    /// FormatString and is parsed back here; SetCurrentValue keeps any binding the host placed on
    /// Value instead of replacing it.
    /// </summary>
    private static void OnValueInternalChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      ((NumericInputBox) d).SetCurrentValue(ValueProperty, decimal.Parse((string) e.NewValue));
    }
    #endregion

    #region FormattedValue
    /// <summary>
    /// Read-only mirror of Value rendered with FormatString, written only in
    /// OnValueChangedInternal.
    /// </summary>
    private static readonly DependencyPropertyKey _formattedValuePropertyKey =
      DependencyProperty.RegisterReadOnly("FormattedValue", typeof (string), typeof (NumericInputBox),
      new FrameworkPropertyMetadata(null));
    public static readonly DependencyProperty FormattedValueProperty = _formattedValuePropertyKey.DependencyProperty;
    #endregion

    #region RawValue
    /// <summary>
    /// Read-only copy of the text box's current Text, refreshed on every TextChanged, so it can
    /// hold unvalidated or non-numeric text; the key commands read their starting number from it.
    /// </summary>
    private static readonly DependencyPropertyKey _rawValuePropertyKey =
      DependencyProperty.RegisterReadOnly("RawValue", typeof (string), typeof (NumericInputBox),
      new PropertyMetadata(null));

    //"Because the RawValue Property is appended to BasedOn in Style, this made property reference PropertyKey.DependencyProperty instead Of DependencyProperty"
    public static DependencyProperty RawValueProperty = _rawValuePropertyKey.DependencyProperty;
    #endregion

    #region Step
    /// <summary>
    /// Amount the plain Up/Down commands add or subtract; zero, the default, disables those two
    /// commands.
    /// </summary>
    public static readonly DependencyProperty StepProperty =
      DependencyProperty.Register("Step", typeof (decimal), typeof (NumericInputBox), new PropertyMetadata(decimal.Zero));
    #endregion

    #region ShiftStep
    /// <summary>
    /// Amount the Shift+Up/Shift+Down commands add or subtract; zero, the default, disables them.
    /// </summary>
    public static readonly DependencyProperty ShiftStepProperty =
      DependencyProperty.Register("ShiftStep", typeof (decimal), typeof (NumericInputBox), new PropertyMetadata(decimal.Zero));
    #endregion

    #region Max
    /// <summary>
    /// Upper bound used by the validator and the commands; CoerceMax keeps it from falling below
    /// Min, e.g. Min 10 with Max set to 5 stores 10.
    /// </summary>
    public static readonly DependencyProperty MaxProperty =
      DependencyProperty.Register("Max", typeof (decimal), typeof (NumericInputBox),
      new PropertyMetadata(decimal.MaxValue, OnMaxChanged, CoerceMax));

    /// <summary>
    /// Pushes the current text back through validation so State reflects the new bound.
    /// </summary>
    private static void OnMaxChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      ((NumericInputBox) d).UpdateTemplatePartBindingSource();
    }
    #endregion Max

    #region Min
    /// <summary>
    /// Lower bound; Min has no coercion of its own, so a Min above Max is handled by re-coercing
    /// Max instead.
    /// </summary>
    public static readonly DependencyProperty MinProperty =
      DependencyProperty.Register("Min", typeof (decimal), typeof (NumericInputBox),
      new PropertyMetadata(decimal.MinValue, OnMinChanged));

    private static void OnMinChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      var ui = (NumericInputBox) d;
      // Max's coercion reads Min, so it must be re-run here; with Max 5 and Min raised to 10, Max
      // becomes 10 before the text is re-validated.
      ui.CoerceValue(MaxProperty);
      ui.UpdateTemplatePartBindingSource();
    }
    #endregion Min

    #region State
    /// <summary>
    /// Result of the last validation, set to Good, NotANumber or OutOfRange only by
    /// NumericInputValidator through the read-only key.
    /// </summary>
    private static readonly DependencyPropertyKey _statePropertyKey =
      DependencyProperty.RegisterReadOnly("State", typeof (NumericInputBoxState), typeof (NumericInputBox),
      new PropertyMetadata(NumericInputBoxState.Good, OnStateChangedInternal));

    public static readonly DependencyProperty StateProperty = _statePropertyKey.DependencyProperty;

    /// <summary>
    /// Called only when State actually changes, so the text is reformatted on entering OutOfRange
    /// and not on each further out-of-range entry.
    /// </summary>
    private static void OnStateChangedInternal(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      var ui = (NumericInputBox) d;
      if ((NumericInputBoxState) e.NewValue == NumericInputBoxState.OutOfRange && ui._partTextBox != null)
      {
        // The validator has just parsed this text, so the parse succeeds; the out-of-range number
        // is redisplayed with FormatString, e.g. "150" becomes "150.00" with format "0.00".
        ui._partTextBox.SetCurrentValue(TextBox.TextProperty, decimal.Parse(ui._partTextBox.Text).ToString(ui.FormatString));
      }
      ui.OnStateChanged(new RoutedEventArgs(StateChangedEvent, ui));
    }
    #endregion

    #region Value
    /// <summary>
    /// Numeric value of the control; its coercion only rounds it to what FormatString shows and
    /// does not clamp it to Min or Max.
    /// </summary>
    public static readonly DependencyProperty ValueProperty =
      DependencyProperty.Register("Value", typeof (decimal), typeof (NumericInputBox),
      new PropertyMetadata(decimal.Zero, OnValueChangedInternal, CoerceValue));

    /// <summary>
    /// Updates FormattedValue first, then the text box, whose source update re-runs validation and
    /// ValueInternal, and finally raises ValueChanged with the old and new decimals.
    /// </summary>
    private static void OnValueChangedInternal(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      var ui = (NumericInputBox) d;
      string newValue = ((decimal) e.NewValue).ToString(ui.FormatString);
      ui.SetValue(_formattedValuePropertyKey, newValue);
      if (ui._partTextBox != null)
      {
        // The resulting ValueInternal string parses to the value already held, so the round trip
        // back into Value settles instead of raising another change.
        ui.SetValueOnTemplatePart(newValue);
      }
      ui.OnValueChanged(new ValueChangedEventArgs(ValueChangedEvent, ui, (decimal) e.OldValue, (decimal) e.NewValue));
    }
    #endregion

    #endregion


    #region Commands
    /// <summary>
    /// Identify a routed UI command that will increase the Value property; invoke by hitting the "Up" arrow key in the TextBox
    /// </summary>
    public static readonly RoutedCommand IncreaseCommand = new RoutedCommand("IncreaseCommand", typeof (NumericInputBox));

    /// <summary>
    /// Identify a routed UI command that will increase the Value property by ShiftStep; invoke by hitting "Shift + Up" keys
    /// </summary>
    public static readonly RoutedCommand ShiftIncreaseCommand = new RoutedCommand("ShiftIncreaseCommand", typeof (NumericInputBox));

    /// <summary>
    /// Identify a routed UI command that will decrease the Value property; invoke by hitting the "Down" arrow key in the TextBox
    /// </summary>
    public static readonly RoutedCommand DecreaseCommand = new RoutedCommand("DecreaseCommand", typeof (NumericInputBox));

    /// <summary>
    /// Identify a routed UI command that will decrease the Value property by ShiftStep; invoke by hitting "Shift + Down" keys
    /// </summary>
    public static readonly RoutedCommand ShiftDecreaseCommand = new RoutedCommand("ShiftDecreaseCommand", typeof (NumericInputBox));
    #endregion

    #region Events
    /// <summary>
    /// Identifies the ValueChanged routed event.
    /// </summary>
    public static readonly RoutedEvent ValueChangedEvent =
      EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, typeof (RoutedEventHandler), typeof (NumericInputBox));

    /// <summary>
    /// Occurs after the value for <see cref="NumericInputBox"/> has changed.
    /// </summary>
    public event RoutedEventHandler ValueChanged
    {
      add { AddHandler(ValueChangedEvent, value); }
      remove { RemoveHandler(ValueChangedEvent, value); }
    }

    /// <summary>
    /// Identifies the StateChanged routed event.
    /// </summary>
    public static readonly RoutedEvent StateChangedEvent =
      EventManager.RegisterRoutedEvent("StateChanged", RoutingStrategy.Bubble, typeof (RoutedEventHandler),
      typeof (NumericInputBox));

    /// <summary>
    /// Occurs after the State for <see cref="NumericInputBox"/> has changed.
    /// </summary>
    public event RoutedEventHandler StateChanged
    {
      add { AddHandler(StateChangedEvent, value); }
      remove { RemoveHandler(StateChangedEvent, value); }
    }
    #endregion

    #region Properties
    public decimal ShiftStep
    {
      get { return (decimal) GetValue(ShiftStepProperty); }
      set { SetValue(ShiftStepProperty, value); }
    }

    public decimal Step
    {
      get { return (decimal) GetValue(StepProperty); }
      set { SetValue(StepProperty, value); }
    }

    public decimal Max
    {
      get { return (decimal) GetValue(MaxProperty); }
      set { SetValue(MaxProperty, value); }
    }

    public decimal Min
    {
      get { return (decimal) GetValue(MinProperty); }
      set { SetValue(MinProperty, value); }
    }

    /// <summary>
    /// Setting this replaces any binding on Value; code inside the control uses SetCurrentValue to
    /// avoid that.
    /// </summary>
    public decimal Value
    {
      get { return (decimal) GetValue(ValueProperty); }
      set { SetValue(ValueProperty, value); }
    }

    public string FormattedValue => (string)GetValue(FormattedValueProperty);

    public decimal DefaultValue
    {
      get { return (decimal) base.GetValue(DefaultValueProperty); }
      set { SetValue(DefaultValueProperty, value); }
    }

    public string RawValue => (string)GetValue(RawValueProperty);

    public NumericInputBoxState State => (NumericInputBoxState)GetValue(StateProperty);

    public string FormatString
    {
      get { return (string) GetValue(FormatStringProperty); }
      set { SetValue(FormatStringProperty, value); }
    }
    #endregion Properties


    #region Methods

    #region Class

    #region Ctor

    static NumericInputBox()
    {
      // Its default style (Themes/Generic.xaml) holds PART_TextBox.
      DefaultStyleKeyProperty.OverrideMetadata(typeof(NumericInputBox), new FrameworkPropertyMetadata(typeof(NumericInputBox)));
    }

    /// <summary>
    /// The validation rule is built here because OnApplyTemplate attaches it to each text box
    /// binding; command and key bindings are registered per instance.
    /// </summary>
    public NumericInputBox()
    {
      // RawProposedValue makes the rule see the typed text before conversion and before
      // ValueInternal's coercion reformats it.
      _validator = new NumericInputValidationRule(NumericInputValidator) { ValidationStep = ValidationStep.RawProposedValue };
      InitialzeChangedCommands();
      InitializeInputBindings();
    }
    #endregion Ctor

    #region Input Bindings / Commands
    /// <summary>
    /// Each command handler starts from RawValue rather than Value, so the step applies to what is
    /// currently typed; CanExecute has already confirmed RawValue parses. The result is written
    /// unformatted and then passes through the binding, validation and coercion like typed text.
    /// </summary>
    private void OnShiftDecreaseCommand(object sender, ExecutedRoutedEventArgs e)
    {
      var ui = (NumericInputBox)sender;
      ui.SetValueOnTemplatePart((decimal.Parse(ui.RawValue) - ui.ShiftStep).ToString());
    }

    private void OnDecreaseCommand(object sender, ExecutedRoutedEventArgs e)
    {
      var ui = (NumericInputBox)sender;
      ui.SetValueOnTemplatePart((decimal.Parse(ui.RawValue) - ui.Step).ToString());
    }

    private void OnShiftIncreaseCommand(object sender, ExecutedRoutedEventArgs e)
    {
      var ui = (NumericInputBox)sender;
      ui.SetValueOnTemplatePart((decimal.Parse(ui.RawValue) + ui.ShiftStep).ToString());
    }

    private void OnIncreaseCommand(object sender, ExecutedRoutedEventArgs e)
    {
      var ui = (NumericInputBox)sender;
      // E.g. RawValue "4.5" plus Step 0.5 writes "5.0", which ValueInternal's coercion with format
      // "0.00" then shows as "5.00".
      ui.SetValueOnTemplatePart((decimal.Parse(ui.RawValue) + ui.Step).ToString());
    }

    /// <summary>
    /// The conditions are joined with &amp;&amp;, so func runs only after TryParse has shown
    /// RawValue to be a number; a null RawValue, before any text change, also disables the command.
    /// </summary>
    private void CanExecuteCommand(NumericInputBox numericInputBox, CanExecuteRoutedEventArgs e, Func<NumericInputBox, bool> func)
    {
      decimal parsedValue;
      e.CanExecute = IsValid(numericInputBox) && decimal.TryParse(numericInputBox.RawValue, out parsedValue) && func.Invoke(numericInputBox);
    }
    #endregion Input Bindings / Commands

    #region Coerce methods
    /// <summary>
    /// Rounds the value to what FormatString can display by comparing its invariant text with its
    /// formatted text and parsing the formatted text back when they differ, e.g. 1.2345 with "0.00"
    /// becomes 1.23.
    /// </summary>
    private static object CoerceValue(DependencyObject d, object basevalue)
    {
      var convertedValue = (decimal)basevalue;
      var ui = (NumericInputBox)d;
      if (!convertedValue.ToString(CultureInfo.InvariantCulture).Equals(convertedValue.ToString(ui.FormatString)))
        return decimal.Parse(convertedValue.ToString(ui.FormatString));
      return convertedValue;
    }

    /// <summary>
    /// A Max below Min is raised to Min; a Max equal to Min is kept.
    /// </summary>
    private static object CoerceMax(DependencyObject d, object baseValue)
    {
      decimal min = (((NumericInputBox)d).Min);
      return ((decimal)baseValue < min) ? min : baseValue;
    }

    // This is done so that when user overtypes the value, it won't have the invalid zero in the front
    // e.g. without this, overtyping 0|.001 - > 1 will result in something like 01.001 (or 01.00 depending on the formatstring)
    private static object CoerceValueInternal(DependencyObject d, object baseValue)
    {
      // Both the initial null value and an emptied text box fall back to DefaultValue, e.g.
      // DefaultValue 5 with format "0.00" gives "5.00"; other text reaching here has passed
      // validation as a number and is re-rendered with FormatString.
      if (string.IsNullOrEmpty((string) baseValue))
        return ((NumericInputBox) d).DefaultValue.ToString(((NumericInputBox) d).FormatString);
      return decimal.Parse(baseValue.ToString()).ToString(((NumericInputBox) d).FormatString);
    }

    /// <summary>
    /// Clamps into Min..Max, checking Min first, then re-coerces ValueInternal so an empty text box
    /// picks up the default.
    /// </summary>
    private static object CoerceDefaultValue(DependencyObject d, object baseValue)
    {
      var value = (decimal) baseValue;
      var ui = (NumericInputBox) d;
      if (value < ui.Min)
      {
        value = ui.Min;
      }

      if (value > ui.Max)
      {
        value = ui.Max;
      }
      ui.CoerceValue(_valueInternalProperty);//Needed to update Value after coercing Default Value
      return value;

    }
    #endregion Coerce methods

    #region Event handling
    protected override void OnPreviewKeyDown(KeyEventArgs e)
    {
      base.OnPreviewKeyDown(e);
      // Hitting "enter"; ensure that TextBox text updates ValueInternal immediately (don't wait on LostFocus)
      if (e.Key == Key.Return && _partTextBox != null)
        UpdateTemplatePartBindingSource();

      // Handle custom TextBox keyboard commands
      KeyBinding match = InputBindings.OfType<KeyBinding>().FirstOrDefault(k => k.Key == e.Key && k.Modifiers == e.KeyboardDevice.Modifiers);
      if (match == null)
        return;

      // Marked handled even when CanExecute is false, so a bound Up/Down key never reaches the
      // TextBox's own key handling.
      e.Handled = true;
      if (match.Command.CanExecute(match.CommandParameter))
        match.Command.Execute(match.CommandParameter);
    }

    /// <summary>
    /// Detaches every handler and the binding from a previous template's text box before looking up
    /// the new one, so a re-templated control does not keep driving an old TextBox.
    /// </summary>
    public override void OnApplyTemplate()
    {
      if (_partTextBox != null)
      {
        _partTextBox.TextChanged -= OnTextBoxTextChanged;
        BindingOperations.ClearBinding(_partTextBox, TextBox.TextProperty);
        _partTextBox.PreviewGotKeyboardFocus -= SelectAllText;
        _partTextBox.PreviewMouseLeftButtonDown -= SelectivelyIgnoreMouseButton;
      }

      _partTextBox = Template.FindName("PART_TextBox", this) as TextBox;
      if (_partTextBox != null)
      {
        var binding = new Binding("ValueInternal") { Source = this, Mode = BindingMode.TwoWay, ValidatesOnExceptions = true };
        binding.ValidationRules.Add(_validator);
        // TextChanged is hooked before the binding is set, so the text written by the binding's
        // first transfer is also copied into RawValue.
        _partTextBox.TextChanged += OnTextBoxTextChanged;
        _partTextBox.SetBinding(TextBox.TextProperty, binding);
        _partTextBox.PreviewGotKeyboardFocus += SelectAllText;
        _partTextBox.PreviewMouseLeftButtonDown += SelectivelyIgnoreMouseButton;
      }
      base.OnApplyTemplate();
    }

    protected virtual void OnValueChanged(ValueChangedEventArgs eventArgs)
    {
      RaiseEvent(eventArgs);
    }

    protected virtual void OnStateChanged(RoutedEventArgs eventArgs)
    {
      RaiseEvent(eventArgs);
    }

    /// <summary>
    /// Coercing DefaultValue re-coerces ValueInternal, whose null base value becomes the formatted
    /// DefaultValue; that in turn sets Value, so the control starts at its default.
    /// </summary>
    protected override void OnInitialized(EventArgs e)
    {
      base.OnInitialized(e);
      CoerceValue(DefaultValueProperty);//Make sure ValueInternal gets a valid value
    }
    #endregion

    #endregion Class


    #region Helpers
    /// <summary>
    /// RawValue follows every keystroke, including text that fails validation and never reaches
    /// ValueInternal.
    /// </summary>
    private void OnTextBoxTextChanged(object sender, TextChangedEventArgs e)
    {
      SetValue(_rawValuePropertyKey, ((TextBox) sender).Text);
    }

    /// <summary>
    /// Runs on PreviewGotKeyboardFocus, so moving focus into the box by keyboard selects its whole
    /// text.
    /// </summary>
    private void SelectAllText(object sender, RoutedEventArgs e)
    {
      var textBox = e.OriginalSource as TextBox;
      if (textBox != null)
        textBox.SelectAll();
    }

    /// <summary>
    /// The original source code placed a SelectAll on the GotFocus event, but it turns
    /// out that a SelectAll() on ANY mouse click will trigger the GotFocus event - and each mouse will be an 
    /// actual LostFocus/GotFocus because they will be TWO separate controls.  By placing the logic on the 
    /// PreviewMouseLeftButtonDown event, we can ensure that the focus is not lost every time.
    /// </summary>
    private void SelectivelyIgnoreMouseButton(object sender, MouseButtonEventArgs e)
    {
      // Find the TextBox
      DependencyObject parent = e.OriginalSource as UIElement;
      // Walks up from the clicked element, which can be an inner part of the TextBox's template,
      // to the TextBox itself.
      while (parent != null && !(parent is TextBox))
        parent = VisualTreeHelper.GetParent(parent);

      if (parent != null)
      {
        var textBox = (TextBox)parent;
        if (!textBox.IsKeyboardFocusWithin)
        {
          // If the text box is not yet focused, give it the focus and
          // stop further processing of this click event.
          textBox.Focus();
          e.Handled = true;
        }
      }
    }

    /// <summary>
    /// Set value on text template trigger UpdateSource binding
    /// </summary>
    /// <param name="value"></param>
    private void SetValueOnTemplatePart(string value)
    {
      // Text is set with SetCurrentValue so the Text binding stays in place, then pushed to the
      // source at once instead of waiting for the binding's update trigger.
      if(_partTextBox != null)
      {
        _partTextBox.SetCurrentValue(TextBox.TextProperty, value);
      }
      UpdateTemplatePartBindingSource();
    }

    /// <summary>
    /// Does nothing before a template supplies the text box or while that text box has no binding.
    /// </summary>
    private void UpdateTemplatePartBindingSource()
    {
      if (_partTextBox != null)
      {
        BindingExpression bindingExpression = BindingOperations.GetBindingExpression(_partTextBox, TextBox.TextProperty);
        if (bindingExpression != null) bindingExpression.UpdateSource();
      }
    }

    /// <summary>
    /// True only when neither the object nor any of its logical descendants has a validation error;
    /// logical children that are not DependencyObjects, such as strings, are skipped.
    /// </summary>
    private static bool IsValid(DependencyObject obj)
    {
      return !Validation.GetHasError(obj) && LogicalTreeHelper.GetChildren(obj).OfType<DependencyObject>().All(IsValid);
    }
    #endregion Helpers
    #endregion Methods

    #region Fields
    private TextBox _partTextBox;
    /// <summary>
    /// Created once per control and reused for the text box binding of each applied template.
    /// </summary>
    private readonly NumericInputValidationRule _validator;

    /// <summary>
    /// Adapts a delegate into a WPF ValidationRule so validation can run an instance method that
    /// reads Min and Max and writes State.
    /// </summary>
    private class NumericInputValidationRule : ValidationRule
    {
      private readonly Func<object, CultureInfo, ValidationResult> _validationFunction;

      public NumericInputValidationRule(Func<object, CultureInfo, ValidationResult> validationFunction)
      {
        _validationFunction = validationFunction;
      }
      public override ValidationResult Validate(object value, CultureInfo cultureInfo)
      {
        return _validationFunction.Invoke(value, cultureInfo);
      }
    }

    /// <summary>
    /// Besides judging the text, this sets State on every non-empty call, and for an out-of-range
    /// number it also writes that number to Value while the failed result keeps the text from
    /// reaching ValueInternal.
    /// </summary>
    private ValidationResult NumericInputValidator(object value, CultureInfo cultureInfo)
    {
      string val = (string)value;

      //Skip validation when textbox empty.
      if (string.IsNullOrEmpty(val))
      {
        // An empty entry is accepted without touching State; ValueInternal's coercion then turns
        // it into DefaultValue.
        return new ValidationResult(true, null);
      }

      // TryParse uses the current culture, the same culture decimal.ToString uses when the control
      // formats values.
      if (!decimal.TryParse(val, out decimal inputValue))
      {
        SetValue(_statePropertyKey, NumericInputBoxState.NotANumber);
        return new ValidationResult(false, null);
      }

      if (inputValue < Min || inputValue > Max)
      {
        SetCurrentValue(ValueProperty, inputValue);
        SetValue(_statePropertyKey, NumericInputBoxState.OutOfRange);
        return new ValidationResult(false, null);
      }

      SetValue(_statePropertyKey, NumericInputBoxState.Good);
      return new ValidationResult(true, null);
    }

    #endregion Fields

    #region Other

    /// <summary>
    /// Each command is enabled only when its step is non-zero, the stepped value stays inside the
    /// range and the current value is not past the opposite bound; e.g. RawValue "9", Step 2 and
    /// Max 10 disables Increase because 11 &gt; 10.
    /// </summary>
    private void InitialzeChangedCommands()
    {
      CommandBindings.Add(new CommandBinding(IncreaseCommand, OnIncreaseCommand, (s, e) => CanExecuteCommand((NumericInputBox)s, e,
                                                                                              inputBox =>
                                                                                              inputBox.Step != decimal.Zero &&
                                                                                              decimal.Parse(inputBox.RawValue) + inputBox.Step <=
                                                                                              inputBox.Max && decimal.Parse(inputBox.RawValue) >= inputBox.Min)));

      CommandBindings.Add(new CommandBinding(ShiftIncreaseCommand, OnShiftIncreaseCommand, (s, e) => CanExecuteCommand((NumericInputBox)s, e,
                                                                                              inputBox =>
                                                                                              inputBox.ShiftStep != decimal.Zero &&
                                                                                              decimal.Parse(inputBox.RawValue) + inputBox.ShiftStep <=
                                                                                              inputBox.Max && decimal.Parse(inputBox.RawValue) >= inputBox.Min)));

      CommandBindings.Add(new CommandBinding(DecreaseCommand, OnDecreaseCommand, (s, e) => CanExecuteCommand((NumericInputBox)s, e,
                                                                                              inputBox =>
                                                                                              inputBox.Step != decimal.Zero &&
                                                                                              decimal.Parse(inputBox.RawValue) - inputBox.Step >=
                                                                                              inputBox.Min && decimal.Parse(inputBox.RawValue) <= inputBox.Max)));

      CommandBindings.Add(new CommandBinding(ShiftDecreaseCommand, OnShiftDecreaseCommand, (s, e) => CanExecuteCommand((NumericInputBox)s, e,
                                                                                              inputBox =>
                                                                                              inputBox.ShiftStep != decimal.Zero &&
                                                                                              decimal.Parse(inputBox.RawValue) - inputBox.ShiftStep >=
                                                                                              inputBox.Min && decimal.Parse(inputBox.RawValue) <= inputBox.Max)));
    }

    /// <summary>
    /// The plain and Shift variants share a key and differ only in modifiers; OnPreviewKeyDown
    /// compares the modifier set exactly to tell them apart.
    /// </summary>
    private void InitializeInputBindings()
    {
      InputBindings.Add(new KeyBinding(IncreaseCommand, Key.Up, ModifierKeys.None));
      InputBindings.Add(new KeyBinding(DecreaseCommand, Key.Down, ModifierKeys.None));
      InputBindings.Add(new KeyBinding(ShiftIncreaseCommand, Key.Up, ModifierKeys.Shift));
      InputBindings.Add(new KeyBinding(ShiftDecreaseCommand, Key.Down, ModifierKeys.Shift));
    }
    #endregion
  }
}

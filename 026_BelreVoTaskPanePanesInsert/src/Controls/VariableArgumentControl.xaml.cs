/*
 * Edits one variable-length argument as a vertical list of value rows. Each row is a
 * VariableArgumentValueControl in ArgValueList, and the rows are kept in step with the
 * ArgumentInstanceViewModel's CurrentValue. Text comes in through PopulateWithValue, which splits
 * the view model's CurrentOutput into rows. It goes out through UpdateOutput, which joins the rows
 * with the delimiter from GetDelimiterString and writes the uppercased result back. LastValue
 * links the two directions: it holds the last emitted string, so a matching CurrentOutput does not
 * rebuild the rows. Rows report edits and pointer or focus activity back here, and the up, down
 * and delete buttons act on whichever row currently shows them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for VariableArgumentControl.xaml
    /// </summary>
    public partial class VariableArgumentControl : UserControl
    {
        /// <summary>
        /// Padded joiners used when the definition has the AND/OR check box. CalculateOutput and
        /// PopulateWithValue compare against these exact strings, spaces included.
        /// </summary>
        private const string AND = " AND ";
        private const string OR = " OR ";

        /// <summary>
        /// Starts with one empty row, so there is always a row to type into before any view model
        /// arrives.
        /// </summary>
        public VariableArgumentControl()
        {
            InitializeComponent();
            this.DataContextChanged += VariableArgumentControl_DataContextChanged;

            // ClearOutput only acts when DataContext is already an ArgumentInstanceViewModel;
            // otherwise it leaves everything unchanged.
            ClearOutput();
            this.AddValue();
        }

        /// <summary>
        /// Each new ArgumentInstanceViewModel rebuilds the rows from its current output, and from
        /// then on this control listens for its value changes and result resets.
        /// </summary>
        private void VariableArgumentControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var viewModel = this.DataContext as ArgumentInstanceViewModel;
            if (viewModel != null)
            {
                PopulateWithValue(viewModel);
                viewModel.CurrentValueChanged += CurrentValueChanged;
                viewModel.ResultsReset += ResultsReset;
            }
        }

        /// <summary>
        /// Unchecks the AND/OR box and drops every row except the first, unhooking each removed
        /// row's events. The first row keeps whatever it holds.
        /// </summary>
        private void ResultsReset(object sender, EventArgs e)
        {
            try
            {
                this.ValueCheckBox.IsChecked = false;
                while (this.ArgValueList.Children.Count > 1)
                {
                    this.CleanUpValueControl(this.ArgValueList.Children[1] as VariableArgumentValueControl);
                    this.ArgValueList.Children.RemoveAt(1);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Rebuilds the rows from the view model. PopulateWithValue returns early when the incoming
        /// output matches LastValue, so values this control just produced do not recreate the rows.
        /// </summary>
        private void CurrentValueChanged(object sender, EventArgs e)
        {
            try
            {
                PopulateWithValue(this.DataContext as ArgumentInstanceViewModel);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void AddMoreArgument(object sender, RoutedEventArgs e)
        {
            AddValue();
        }

        /// <summary>
        /// Unhooks every row before emptying the panel, so removed rows no longer call back into
        /// this control.
        /// </summary>
        private void ClearValues()
        {
            foreach (var child in ArgValueList.Children)
            {
                var child2 = child as VariableArgumentValueControl;
                if (child2 == null) continue;

                this.CleanUpValueControl(child2);
            }
            this.ArgValueList.Children.Clear();
        }

        private void AddValue(string displayValue)
        {
            AddValue(displayValue, "");
        }

        private void AddValue()
        {
            AddValue("", "");
        }

        /// <summary>
        /// The output value is only applied together with a non-empty display value; with an empty
        /// display value the row starts blank. Any handler subscribed here must also be removed in
        /// CleanUpValueControl.
        /// </summary>
        private void AddValue(string displayValue, string outputValue)
        {
            VariableArgumentValueControl valueControl = new VariableArgumentValueControl();

            if (!String.IsNullOrEmpty(displayValue))
            {
                valueControl.ValueCombo.Text = valueControl.DisplayValue = displayValue;
                valueControl.OutputValue = outputValue;
            }

            // Rows share this control's view model, which they need for their own lookup and
            // function commands.
            valueControl.DataContext = this.DataContext;

            valueControl.ValueChanged += UpdateOutput;
            valueControl.UserInputEvent += KeyboardEvent;
            valueControl.UpButton.Click += UpButtonClickEvent;
            valueControl.DownButton.Click += DownButtonClickEvent;
            valueControl.DeleteButton.Click += DeleteButtonClickEvent;

            ArgValueList.Children.Add(valueControl);
            // The AND/OR box only makes sense with two or more rows, so it appears when the second
            // row is added and the definition asks for it.
            if (this.ArgValueList.Children.Count > 1)
            {
                var argumentInstanceViewModel = this.DataContext as ArgumentInstanceViewModel;
                if (argumentInstanceViewModel != null && (argumentInstanceViewModel.Definition.HasVariableArgCheckBox && !this.ValueCheckBox.IsVisible))
                {
                    ValueCheckBox.Visibility = Visibility.Visible;
                }
            }
            UpdateTextLabel();
        }

        /// <summary>
        /// Mirror of the subscriptions made in AddValue; called before a row is dropped.
        /// </summary>
        private void CleanUpValueControl(VariableArgumentValueControl valueControl)
        {
            valueControl.ValueChanged -= UpdateOutput;
            valueControl.UserInputEvent -= KeyboardEvent;
            valueControl.UpButton.Click -= UpButtonClickEvent;
            valueControl.DownButton.Click -= DownButtonClickEvent;
            valueControl.DeleteButton.Click -= DeleteButtonClickEvent;
        }

        /// <summary>
        /// Moves a value by exchanging the contents of two rows rather than reordering the panel's
        /// children. The buttons are then hidden on source and shown on destination, so they stay
        /// with the value that moved. For example, with rows A, B, C and buttons on B, Up swaps B
        /// into the first row, which then shows the buttons.
        /// </summary>
        private void SwapValueControl(VariableArgumentValueControl source, VariableArgumentValueControl destination)
        {
            var tempString = "";

            tempString = source.OutputValue;
            source.OutputValue = destination.OutputValue;
            destination.OutputValue = tempString;

            tempString = source.DisplayValue;
            source.DisplayValue = destination.DisplayValue;
            destination.DisplayValue = tempString;

            tempString = source.ValueCombo.Text;
            source.ValueCombo.Text = destination.ValueCombo.Text;
            destination.ValueCombo.Text = tempString;

            source.UpButton.Visibility = Visibility.Hidden;
            source.DownButton.Visibility = Visibility.Hidden;
            source.DeleteButton.Visibility = Visibility.Hidden;
            destination.UpButton.Visibility = Visibility.Visible;
            destination.DownButton.Visibility = Visibility.Visible;
            destination.DeleteButton.Visibility = Visibility.Visible;
            // The order of values changed, so the joined output is recomputed.
            UpdateOutput(source, EventArgs.Empty);
        }

        /// <summary>
        /// Acts on the first row whose delete button is visible, which is the row the buttons are
        /// currently shown for.
        /// </summary>
        private void DeleteButtonClickEvent(object sender, EventArgs e)
        {
            try
            {
                foreach (var child in ArgValueList.Children)
                {
                    var valueControl = child as VariableArgumentValueControl;
                    if (valueControl == null || !valueControl.DeleteButton.IsVisible) continue;

                    // The panel's collection is modified here, so the loop must stop; the break
                    // below ensures enumeration does not continue.
                    ArgValueList.Children.Remove(valueControl);
                    this.CleanUpValueControl(valueControl);
                    // Relabels the remaining rows, so a row that moves into first place gets the
                    // main label.
                    UpdateTextLabel();
                    if (valueControl.ValueCombo.Text != null)
                    {
                        UpdateOutput(sender, e);
                    }

                    // Back to a single row, so the AND/OR box is hidden again.
                    if (ArgValueList.Children.Count == 1 && this.ValueCheckBox.IsVisible)
                    {
                        this.ValueCheckBox.Visibility = Visibility.Hidden;
                    }
                    break;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Finds the row showing the buttons, remembers it in src and sets position, so the next
        /// row becomes the swap target. If the marked row is the last one, count equals
        /// Children.Count - 1 and nothing happens. Example with three rows and buttons on the
        /// middle one: count is 1, not 2, so the middle row is swapped with the third.
        /// </summary>
        private void DownButtonClickEvent(object sender, EventArgs e)
        {
            try
            {
                int count = 0;
                int position = 0;
                VariableArgumentValueControl src = null;

                foreach (var child in ArgValueList.Children)
                {
                    var srcValueControl = child as VariableArgumentValueControl;
                    if (srcValueControl == null) continue;
                    if (position == 1)
                    {
                        if (src != null) SwapValueControl(src, srcValueControl);
                        return;
                    }

                    if (srcValueControl.DownButton.IsVisible)
                    {
                        if (count == ArgValueList.Children.Count - 1) return;
                        position = 1;
                    }
                    src = srcValueControl;
                    count++;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// dest trails one row behind the loop. When the row showing the buttons is found, it is
        /// swapped with the row above it. A marked first row (count 0) has nothing above it, so the
        /// click is ignored.
        /// </summary>
        private void UpButtonClickEvent(object sender, EventArgs e)
        {
            try
            {
                int count = 0;
                VariableArgumentValueControl dest = null;

                foreach (var child in ArgValueList.Children)
                {
                    var srcValueControl = child as VariableArgumentValueControl;
                    if (srcValueControl == null) continue;

                    if (srcValueControl.UpButton.IsVisible)
                    {
                        if (count == 0) return;
                        if (dest != null) SwapValueControl(srcValueControl, dest);
                        return;
                    }
                    dest = srcValueControl;
                    count++;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Focus or pointer arriving on the panel itself clears the buttons from every row; a row
        /// shows them again through KeyboardEvent.
        /// </summary>
        private void StackPanelGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                HideAllEventButtons();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void StackPanelMouseEnter(object sender, MouseEventArgs e)
        {
            try
            {
                HideAllEventButtons();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// A visible up button is the marker for the row that currently shows the button set, so
        /// only that row's three buttons are hidden.
        /// </summary>
        private void HideAllEventButtons()
        {
            foreach (var child in ArgValueList.Children)
            {
                var child2 = child as VariableArgumentValueControl;
                if (child2 == null) continue;
                if (child2.UpButton.IsVisible)
                {
                    child2.UpButton.Visibility = Visibility.Hidden;
                    child2.DownButton.Visibility = Visibility.Hidden;
                    child2.DeleteButton.Visibility = Visibility.Hidden;
                }
            }
        }

        /// <summary>
        /// Runs when a row reports mouse enter or keyboard focus. With a single row no buttons are
        /// shown, since there is nothing to move and deleting would leave no row. Otherwise the
        /// buttons move to the sender, so at most one row carries them and the button handlers can
        /// find it.
        /// </summary>
        private void KeyboardEvent(object sender, EventArgs e)
        {
            try
            {
                var valueControl = sender as VariableArgumentValueControl;
                if (valueControl == null) return;
                if (ArgValueList.Children.Count == 1) return;

                this.HideAllEventButtons();

                valueControl.UpButton.Visibility = Visibility.Visible;
                valueControl.DownButton.Visibility = Visibility.Visible;
                valueControl.DeleteButton.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Empties both the view model's value and LastValue, so the two stay equal after a reset.
        /// </summary>
        private void ClearOutput()
        {
            var argumentInstanceViewModel = this.DataContext as ArgumentInstanceViewModel;
            if (argumentInstanceViewModel != null)
            {
                argumentInstanceViewModel.CurrentValue = "";
                this.LastValue = "";
            }
        }

        /// <summary>
        /// Toggling AND/OR changes both the joiner in the output and the row labels.
        /// </summary>
        private void CheckBoxStatusChange(object sender, EventArgs args)
        {
            try
            {
                UpdateOutput(sender, args);
                UpdateTextLabel();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Called by rows through ValueChanged, by other handlers here, and directly by a row's
        /// function command. LastValue is set before CurrentValue, so any change notification
        /// raised by that assignment already finds the matching LastValue.
        /// </summary>
        public void UpdateOutput(object sender, EventArgs args)
        {
            try
            {
                var argumentInstanceViewModel = this.DataContext as ArgumentInstanceViewModel;
                if (argumentInstanceViewModel != null)
                {
                    var output = this.CalculateOutput();
                    this.LastValue = output;
                    argumentInstanceViewModel.CurrentValue = output;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Falls back to a comma without a view model. With the check box definition it returns "
        /// OR " when checked and " AND " when unchecked, or an empty string while the box is
        /// disabled. Any other definition supplies its own VariableArgDelimiterString.
        /// </summary>
        private string GetDelimiterString()
        {
            string delimiterString = ",";
            var argumentInstanceViewModel = this.DataContext as ArgumentInstanceViewModel;
            if (argumentInstanceViewModel != null)
            {
                if (argumentInstanceViewModel.Definition.HasVariableArgCheckBox)
                {
                    if (this.ValueCheckBox.IsEnabled)
                        delimiterString = this.ValueCheckBox.IsChecked.GetValueOrDefault() ? OR : AND;
                    else
                        delimiterString = "";
                }
                else
                    delimiterString = argumentInstanceViewModel.Definition.VariableArgDelimiterString;
            }
            return delimiterString;
        }

        /// <summary>
        /// For multi-value arguments the first row gets the definition's label and each later row
        /// gets "OR:" or "AND:" to match the box, or the definition's secondary label. Otherwise
        /// only the first row is labelled.
        /// </summary>
        private void UpdateTextLabel()
        {
            var argumentInstanceViewModel = this.DataContext as ArgumentInstanceViewModel;
            if (argumentInstanceViewModel == null) return;

            if (argumentInstanceViewModel.Definition.IsMultiVariableArg)
            {
                int count = 0;
                foreach (var child in ArgValueList.Children)
                {
                    var valueControl = child as VariableArgumentValueControl;
                    if (valueControl == null) continue;
                    if (count == 0)
                    {
                        valueControl.TextLabel.Text = argumentInstanceViewModel.Definition.Label;
                    }
                    else
                    {
                        if (argumentInstanceViewModel.Definition.HasVariableArgCheckBox)
                        {
                            if (this.ValueCheckBox.IsChecked.GetValueOrDefault())
                                valueControl.TextLabel.Text = "OR:";
                            else
                                valueControl.TextLabel.Text = "AND:";
                        }
                        else
                            valueControl.TextLabel.Text = argumentInstanceViewModel.Definition.VariableArgSecondaryLabel;
                    }
                    count++;
                }
            }
            else
            {
                var valueControl = this.ArgValueList.Children[0] as VariableArgumentValueControl;
                if (valueControl == null) return;
                valueControl.TextLabel.Text = argumentInstanceViewModel.Definition.Label;
            }
        }

        /// <summary>
        /// A row contributes its OutputValue when set, or else the combo text, and empty rows are
        /// skipped. i counts the contributing rows. With two or more rows and an AND/OR joiner, the
        /// result is wrapped, for example rows a and b checked OR give "(A OR B)=1". A single row
        /// "x" gives "X", and a comma joiner gives "A,B".
        /// </summary>
        private string CalculateOutput()
        {
            string output = "";
            string results = "";

            var delimiterString = this.GetDelimiterString();

            var i = 0;
            foreach (var child in ArgValueList.Children)
            {
                var valueControl = child as VariableArgumentValueControl;
                if (valueControl == null) continue;

                var thisOutput = valueControl.OutputValue != "" ? valueControl.OutputValue : valueControl.ValueCombo.Text;
                if (String.IsNullOrEmpty(thisOutput)) continue;
                if (results != "")
                    results += delimiterString;
                results += thisOutput;
                ++i;
            }

            if (i > 1)
            {
                if (delimiterString == AND || delimiterString == OR)
                {
                    output = "(" + results + ")=1";
                }
                else
                    output = results;
            }
            else
                output = results;

            return output.ToUpper();
        }

        /// <summary>
        /// Returns early when the incoming output matches what this control last emitted. Otherwise
        /// every path below adds at least one row.
        /// </summary>
        private void PopulateWithValue(ArgumentInstanceViewModel argumentInstanceViewModel)
        {
            if (argumentInstanceViewModel == null) return;

            var tempOutput = argumentInstanceViewModel.CurrentOutput;
            if (this.LastValue == tempOutput.ToUpper()) return;
            this.ClearValues();

            var delimiterString = this.GetDelimiterString();
            var handled = false;
            // With a comma delimiter the FQL parser splits the text, so commas inside a value do
            // not split it. Any other delimiter, or text the parser cannot turn into a non-empty
            // tree, falls through to the plain split below.
            if (delimiterString == ",")
            {
                var parser = new FqlCodeParser();
                var codeGroup = parser.ParseFqlCode(tempOutput);
                if (codeGroup != null)
                {
                    if (codeGroup.CodeTree.Count > 0)
                    {
                        // Because this argument is a multi-argument list, the AddValue method needs to be called once for each value in the list.
                        // However, each value in the list gets added to the codeGroup's CodeTree List - because the FQL parser handles
                        // argument lists of multiple arguments separated by ","
                        foreach (var codeBlock in codeGroup.CodeTree)
                        {
                            // When a value matches an enum entry, the row shows its display text
                            // but keeps the raw text as its output.
                            var enumDefinition = argumentInstanceViewModel.FindEnumDisplayValue(codeBlock.FullText);
                            if (enumDefinition == null)
                                AddValue(codeBlock.FullText);
                            else
                                AddValue(enumDefinition, codeBlock.FullText);
                        }

                        handled = true;
                    }
                }
            }

            if (!handled)
            {
                // The joiner found in the text sets the check box, AND taking precedence when both
                // appear. The "(...)=1" wrapper added by CalculateOutput is then stripped. For
                // example, "(A OR B)=1" has length 10, so Substring(1, 6) gives "A OR B".
                if (argumentInstanceViewModel.Definition.HasVariableArgCheckBox)
                {
                    if (tempOutput.Contains(AND))
                    {
                        delimiterString = AND;
                        this.ValueCheckBox.IsChecked = false;
                    }
                    else if (tempOutput.Contains(OR))
                    {
                        delimiterString = OR;
                        this.ValueCheckBox.IsChecked = true;
                    }

                    if (tempOutput.EndsWith(")=1"))
                    {
                        var beginIndex = tempOutput.IndexOf("(");
                        if (beginIndex == 0)
                        {
                            tempOutput = tempOutput.Substring(beginIndex + 1, tempOutput.Length - 4);
                        }
                    }
                }

                // Empty pieces are dropped; if nothing remains, one blank row is added so the list
                // is never empty.
                var valueList = tempOutput.Split(new[] { delimiterString }, StringSplitOptions.RemoveEmptyEntries);
                if (valueList.Count() == 0)
                {
                    this.AddValue();
                }
                else
                {
                    for (int i = 0; i < valueList.Count(); i++)
                    {
                        var outputValue = valueList[i].Trim();
                        var valueToAdd = argumentInstanceViewModel.FindEnumDisplayValue(outputValue);
                        if (valueToAdd == null)
                            this.AddValue(outputValue);
                        else
                            this.AddValue(valueToAdd, outputValue);
                    }
                }
            }
        }

        /// <summary>
        /// The uppercased string last written to the view model by UpdateOutput, or empty after
        /// ClearOutput; PopulateWithValue compares against it.
        /// </summary>
        public string LastValue { get; set; }
    }
}

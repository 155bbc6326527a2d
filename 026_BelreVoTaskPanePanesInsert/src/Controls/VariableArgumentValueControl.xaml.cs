/*
 * One value row inside a VariableArgumentControl: a combo box with a text label and up, down and
 * delete buttons. The row keeps an output value and a display value. It raises ValueChanged when
 * an edit is committed (Return, plain F4, a selection, loss of focus or a lookup result). It
 * raises UserInputEvent on pointer entry or keyboard focus, which the parent uses to show this
 * row's buttons. Lookups go through the shared ArgumentInstanceViewModel, and the function command
 * is forwarded to the enclosing FormulaArgumentsControl's view model.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for VariableArgumentValueControl.xaml
    /// </summary>
    public partial class VariableArgumentValueControl : UserControl
    {
        /// <summary>
        /// When non-empty, this is what the parent emits for the row instead of the combo text.
        /// </summary>
        public string OutputValue;
        public string DisplayValue;

        public event EventHandler ValueChanged;
        public event EventHandler UserInputEvent;

        public VariableArgumentValueControl()
        {
            InitializeComponent();
            OutputValue = "";
            DisplayValue = "";
        }

        private void OnUserInputEvent()
        {
            if (UserInputEvent != null)
            {
                UserInputEvent.Invoke(this, EventArgs.Empty);
            }
        }

        private void OnValueChanged()
        {
            if (ValueChanged != null)
            {
                ValueChanged.Invoke(this, EventArgs.Empty);
            }
        }

        private void UserControl_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                    OnValueChanged();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void ValueCombo_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Only a bare F4 with no Alt, Ctrl or Shift commits the value; the key is then
                // marked handled.
                if (e.Key == Key.F4 && ((e.KeyboardDevice.Modifiers & ModifierKeys.Alt) == 0) &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Control) == 0) &&
                    ((e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == 0))
                {
                    OnValueChanged();
                    e.Handled = true;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void ValueCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // Picking an enum entry stores its display and output text. Any other selection
                // change leaves them as they are but still reports a change.
                if (e.AddedItems.Count > 0)
                {
                    var enumValueViewModel = e.AddedItems[0] as EnumValueViewModel;
                    if (enumValueViewModel != null)
                    {
                        DisplayValue = enumValueViewModel.Display;
                        OutputValue = enumValueViewModel.Output;
                    }
                }
                OnValueChanged();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void ValueCombo_PreviewLostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                OnValueChanged();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void MouseEnterHandler(object sender, System.Windows.Input.MouseEventArgs mouseEventArgs)
        {
            try
            {
                OnUserInputEvent();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Leaving the row keeps the buttons while the pointer is over one of them, so moving onto
        /// a button does not hide it before the click.
        /// </summary>
        private void MouseLeaveHandler(object sender, System.Windows.Input.MouseEventArgs mouseEventArgs)
        {
            try
            {
                if (this.DeleteButton.IsMouseOver || this.UpButton.IsMouseOver || this.DownButton.IsMouseOver)
                    return;

                DeleteButton.Visibility = Visibility.Hidden;
                UpButton.Visibility = Visibility.Hidden;
                DownButton.Visibility = Visibility.Hidden;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void GotKeyboardFocusHandler(object sender, System.Windows.Input.KeyboardFocusChangedEventArgs e)
        {
            try
            {
                OnUserInputEvent();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void LaunchVariableArgLookup(object sender, System.EventArgs e)
        {
            try
            {
                // If this functionality is used as a result of an invalid FQL search, there is no UI element to find
                if (UIHelper.FindVisualParent<VariableArgumentControl>(this) == null) return;
                var argumentInstanceViewModel = this.DataContext as ArgumentInstanceViewModel;
                if (argumentInstanceViewModel == null) return;

                argumentInstanceViewModel.LaunchLookupDialogAsync(HandleVariableArgLookup);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// A lookup result sets the output, display and combo text all to its Output; a cancelled
        /// lookup (null) empties all three. Either way the parent recomputes.
        /// </summary>
        void HandleVariableArgLookup(EnumValueViewModel value)
        {
            try
            {
                if (value != null)
                {
                    OutputValue = DisplayValue = ValueCombo.Text = value.Output;
                }
                else
                    OutputValue = DisplayValue = ValueCombo.Text = "";
                OnValueChanged();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// An empty row is first filled with the placeholder "Select Formula". The parent's output
        /// is updated before the formula command runs, so the placeholder is already in the view
        /// model. The command then receives this row's view model and display value.
        /// </summary>
        private void FunctionCommand(object sender, EventArgs args)
        {
            try
            {
                if (String.IsNullOrEmpty(this.DisplayValue))
                    OutputValue = DisplayValue = ValueCombo.Text = "Select Formula";

                var varArgControl = UIHelper.FindVisualParent<VariableArgumentControl>(this);
                if (varArgControl == null) return;
                varArgControl.UpdateOutput(this, EventArgs.Empty);

                var foTopLevelControl = UIHelper.FindVisualParent<FormulaArgumentsControl>(this);
                if (foTopLevelControl == null) return;

                var foTopLevelControlVM = foTopLevelControl.DataContext as FormulaArgumentsViewModel;
                if (foTopLevelControlVM == null) return;

                var argVM = this.DataContext as ArgumentInstanceViewModel;
                foTopLevelControlVM.VariableArgumentFunctionCommand.Execute(new FormulaArgumentsViewModel.ArgumentInstanceValueEventArgs(argVM, this.DisplayValue));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}

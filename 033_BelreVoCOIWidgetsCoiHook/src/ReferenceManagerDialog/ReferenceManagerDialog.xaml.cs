/*
 * Runs the reference manager as a modal window whose value field is either the typeahead widget or
 * a plain text box. The constructor builds the view model and, when the typeahead can be created,
 * places it in QAtypeaheadHost. OnLoaded then binds the widget's inner text box into
 * CurrentReferenceValue and preselects a reference. Selections from the list, create-new,
 * identifier lookup and the cell picker all go through SetReferenceValue. ShowDialog waits on a
 * nested dispatcher frame that OnClosed ends, so the dialog can hide while the cell picker is open
 * and be shown again when it closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Threading;

using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.Interop.BelreVo_API;
using BelreVo.Platform.Presentation;
using BelreVo.Platform.Presentation.Typeahead;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.CellRefPicker;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;
using SyneTia;
using SelectionChangedEventArgs = System.Windows.Controls.SelectionChangedEventArgs;
using WindowWrapper = UIExtensions.WindowWrapper;

using FormsApplication = System.Windows.Forms.Application;
using Binding = System.Windows.Data.Binding;
using MessageBox = BelreVo.Platform.Presentation.MessageBoxEx;
using Window = System.Windows.Window;

namespace BelreVo.COIWidgets.CoiHook.ReferenceManagerDialog
{
    public partial class ReferenceManagerDialog : ConfirmationDialogWindow
    {
        /// <summary>
        /// Shared reference manager, used to build the view model and to reach the host Excel
        /// application for the cell picker.
        /// </summary>
        private readonly IReferenceManagerWrapper _referenceManagerWrapperInstance = 
            ReferenceManager.GetSingleton();
        private ReferenceManagerViewModel _referenceManagerViewModel;
        /// <summary>
        /// Created on the first lookup and reused by later lookups.
        /// </summary>
        private IdentifierLookupDlg _iL3;
        private readonly string _preselectName;
        /// <summary>
        /// Non-null while the outer ShowDialog call is pumping its nested frame. A ShowDialog call
        /// made during that time, from the cell picker's close, sees it and only shows the window
        /// again.
        /// </summary>
        private DispatcherFrame _frameAwaitingDialogClose;

        public ReferenceManagerDialog(string preselectName = null)
        {
            InitializeComponent();
            _preselectName = preselectName;
            // Runs after InitializeComponent because it needs QAtypeaheadHost from the XAML.
            SetDataContext();

            Loaded += OnLoaded;
            Closed += OnClosed;
        }

        /// <summary>
        /// Show the ReferenceManagerDialog, pushes context to DispatcherFrame
        /// </summary>
        /// <returns>The dialog result</returns>
        public bool? ShowDialog()
        {
            // Reentrant call while the frame is already pushed: show the window again without a
            // new frame, so the outer call still owns the frame and its cleanup.
            if (_frameAwaitingDialogClose != null)
                return base.ShowDialog();

            try
            {
                _frameAwaitingDialogClose = new DispatcherFrame();
                base.ShowDialog();
                // Keeps the caller waiting after base.ShowDialog returns, until OnClosed sets
                // Continue to false.
                Dispatcher.PushFrame(_frameAwaitingDialogClose);
            }
            finally
            {
                // Cleared even if showing throws, so a later ShowDialog starts a fresh frame.
                _frameAwaitingDialogClose = null;
            }

            return DialogResult;
        }

        private void OnClosed(object sender, EventArgs eventArgs)
        {
            try
            {
                _referenceManagerViewModel.Dispose();
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
            finally
            {
                // Done in finally so the frame is released even when Dispose throws; otherwise the
                // caller of ShowDialog would stay blocked.
                SetUserSessionComplete();
            }
        }

        private void SetUserSessionComplete()
        {
            try
            {
                if (_frameAwaitingDialogClose != null)
                    _frameAwaitingDialogClose.Continue = false;
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Each step returns quietly on null, which leaves the field unbound when the typeahead
            // was never created.
            try
            {
                var typeaheadHost = GetTypeaheadControl();
                if (typeaheadHost == null)
                    return;

                var typeaheadControl = typeaheadHost.GetTypeaheadControl();
                if (typeaheadControl == null)
                    return;

                var internalTypeahead = typeaheadControl.Widget;
                if (internalTypeahead == null)
                    return;

                // The editable text box is found by its template part name, which works only once
                // the template is applied, hence this runs on Loaded.
                var textBox = 
                    internalTypeahead.Template.FindName("PART_EditableTextBox", internalTypeahead) as TextBox;
                if (textBox == null)
                    return;

                // OneWayToSource: typing updates CurrentReferenceValue, but view model changes
                // don't flow back, so SetReferenceValue also pushes text into the edit box.
                var textboxBinding =
                     new Binding("CurrentReferenceValue")
                     {
                         Mode = BindingMode.OneWayToSource,
                         Source = _referenceManagerViewModel
                     };
                
                textBox.SetBinding(TextBox.TextProperty, textboxBinding);
                // Matches the font size of the QAtxtName field.
                textBox.FontSize = QAtxtName.FontSize;

                _referenceManagerViewModel.SetCurrentReference(_preselectName);
                // If no reference is current after preselecting, the value field is left as it is.
                if (_referenceManagerViewModel.CurrentReference == null)
                    return;
                
                SetReferenceValue(_referenceManagerViewModel.CurrentReference.Value);
            }
            catch (Exception exception)
            {
                Log.Error("Error in OnLoaded", exception);
            }
        }

        private void SetDataContext()
        {
            // An existing view model is reused rather than replaced.
            if (_referenceManagerViewModel == null)
                _referenceManagerViewModel = new ReferenceManagerViewModel(_referenceManagerWrapperInstance);

            DataContext = _referenceManagerViewModel;

            // ReferenceValueControl decides which value control is shown; the visibility
            // converters map Typeahead and Textbox to Visible or Collapsed.
            if (TryInitializeTypeahead())
            {
                _referenceManagerViewModel.ReferenceValueControl = ReferenceManagerViewModel.ReferenceValueControlType.Typeahead;
            }
            else
            {
                Log.Debug("Unable to initialize Typeahead control. Falling back to basic textbox");
                _referenceManagerViewModel.ReferenceValueControl = ReferenceManagerViewModel.ReferenceValueControlType.Textbox;
            }
        }

        private bool TryInitializeTypeahead()
        {
            var control = new MinimalTypeaheadControl();
            // A null or uninitialized widget means MinimalTypeaheadControl's setup failed.
            if (control.TypeaheadControl == null || !control.TypeaheadControl.IsInitialized)
                return false;

            // If the host already holds one child, it counts as set up and nothing is added; the
            // freshly built control is discarded.
            if (QAtypeaheadHost.Children.Count == 1)
                return true;

            control.TypeaheadControl.SetArgs(Constants.TypeaheadArgs);
            control.TypeaheadControl.Name = "QAtxtTypeahead";
            QAtypeaheadHost.Children.Add(control.TypeaheadControl);

            return true;
        }

        private IDWidgetWPFControl GetTypeaheadControl()
        {
            if (QAtypeaheadHost.Children.Count == 0)
                return null;

            // Returns null when the first child isn't the typeahead widget.
            return QAtypeaheadHost.Children[0] as IDWidgetWPFControl;
        }

        private void OnReferenceChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                var value = string.Empty;

                // An empty selection, such as a cleared list, sets the value to an empty string.
                if (e.AddedItems.Count > 0 && e.AddedItems[0] is ReferenceViewModel newItem)
                    value = newItem.Value;

                SetReferenceValue(value);
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        private void OnCreateNewClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                _referenceManagerViewModel.CreateNewCommand.Execute(null);
                // Reads CurrentReferenceValue after the command runs, so the edit box shows
                // whatever value the command left.
                SetReferenceValue(_referenceManagerViewModel.CurrentReferenceValue);
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        private void OnIdentifierLookupClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                LaunchIdentifierLookup();
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        private void OnCellReferenceClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                LaunchCellReferencePicker();
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        private void LaunchIdentifierLookup()
        {
            if (_iL3 == null)
                _iL3 = new IdentifierLookupDlg(
                    StandaloneUtilities.ShouldUseIdLookup4() ? null : new BelreVo_APIClass());

            // The steps run in a fixed order: build the arguments, convert them, run, post-run,
            // then read ListResults. The current value is passed as the single seed item.
            _iL3.BuildLaunchArgs(
                Constants.IdentifierLookupApp,
                Constants.IdentifierLookup3Args,
                new List<string> { _referenceManagerViewModel.CurrentReferenceValue },
                "WORKSTATION");
            _iL3.ConvertLaunchArgs();
            _iL3.Run();
            _iL3.PostRun();
            IdentifierLookupCompleted(_iL3.ListResults);
        }

        private void IdentifierLookupCompleted(List<string> results)
        {
            // Index 1 holds the choice. Fewer than two entries or "_CANCEL" leaves the value
            // unchanged, and "_NOSELECTION" clears it to an empty string.
            if (results.Count < 2 || results[1] == "_CANCEL")
                return;

            string selected = results[1] == "_NOSELECTION" ? "" : results[1];
            SetReferenceValue(selected);
        }

        private void LaunchCellReferencePicker()
        {
            var excelApp = new ExcelApplication(_referenceManagerWrapperInstance.CoiDirector.Context.Application);
            var cellRefMonitor = new PollingCellRefMonitor(excelApp);
            var form = new CellRefPickerForm(false, excelApp, cellRefMonitor);
            form.Text = Properties.Resources.ReferenceManagerDialog_CellReferencePickerTitle;

            form.Closed += CellRefPickerFormClosed;

            WinApi.SetForegroundWindow(new System.Windows.Interop.WindowInteropHelper(
                 this).Owner);

            // Hiding frees the user to click cells in Excel; CellRefPickerFormClosed shows the
            // dialog again.
            Hide();

            // The picker form is owned by Excel's window through its handle.
            form.Show(new WindowWrapper(excelApp.Hwnd));
        }

        private void CellRefPickerFormClosed(object sender, System.EventArgs e)
        {
            var form = sender as CellRefPickerForm;
            try
            {
                if (form == null)
                    return;

                var selectedCellAddress = form.SelectedCellAddress;
                // A bare "=" counts as no selection and leaves the value unchanged.
                if (!string.IsNullOrEmpty(selectedCellAddress) && selectedCellAddress != "=")
                    SetReferenceValue(MassageCellAddress(selectedCellAddress));
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
            finally
            {
                try
                {
                    if (form != null)
                    {
                        try
                        {
                            // Unsubscribing before Close keeps this Close call from running the
                            // handler again.
                            form.Closed -= CellRefPickerFormClosed;
                            form.Close();
                        }
                        finally
                        {
                            // The inner finally shows the dialog again even if Close throws. This
                            // reenters ShowDialog, which finds the pending frame and only shows
                            // the window.
                            ShowDialog();
                        }
                    }
                }
                catch (Exception expt)
                {
                    Log.Error(expt);
                }
            }
        }

        /// <summary>
        /// Filters cell address to be us excel friendly format
        /// </summary>
        private static string MassageCellAddress(string cellAddress)
        {
            // An apostrophe means the sheet name is quoted, so the split uses "'!" to drop the
            // closing quote along with the separator.
            var hasApostrophe = cellAddress.IndexOf("'", StringComparison.InvariantCulture) >= 0;

            // The cell address returned by Excel has the following format: '[<filename>]<worksheetname>'!<alpha><numeric>
            // It is in this order to account for filenames and/or worksheet names that may have a ] or ! in it.

            var splits = cellAddress.Split(
                new[] { "]", hasApostrophe ? "'!" : "!" },
                StringSplitOptions.RemoveEmptyEntries);

            // For example, "'[Book1.xlsx]Data'!$B$7" splits into "'[Book1.xlsx", "Data" and
            // "$B$7". Any other piece count throws, and the caller logs it without changing the
            // value.
            if (splits.Length != 3)
                throw new Exception("Unable to parse Cell address");

            // With the split above, splits[1] is the worksheet name, here "Data".
            var filename = splits[1];

            var addressSplit = splits[2].Replace("$", "");

            // Alpha takes the leading letters and Numeric takes the digits right after them: "B7"
            // gives B and 7, and for "B7:C9" only B and 7 are kept.
            var regex = new Regex(@"(?<Alpha>[\p{L}]*)(?<Numeric>\d*)");
            var match = regex.Match(addressSplit);

            var alpha = match.Groups["Alpha"].Value;
            var numeric = match.Groups["Numeric"].Value;
            
            // For example, sheet Data and cell B7 give "='Data'!$B$7".
            return string.Format("='{0}'!${1}${2}", filename, alpha, numeric);
        }

        private void SetReferenceValue(string newValue)
        {
            // Sets the view model and the typeahead edit box together because the text binding is
            // one-way to source. With the plain text box, only the view model changes.
            _referenceManagerViewModel.CurrentReferenceValue = newValue;
            var typeaheadControl = GetTypeaheadControl();
            typeaheadControl?.SetEditBoxText(newValue);
        }

        private void LoggedClose()
        {
            try
            {
                Close();
            }
            catch (Exception e)
            {
                Log.Error("Error closing Reference Manager dialog", e);
                // Rethrows after logging, so an error from the finally blocks of the button
                // handlers still propagates.
                throw;
            }
        }

        #region Button Events

        private void OnSaveAndUpdateClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Runs before saving so that a pending add or modify can be applied first.
                PromptForOutstandingEdits();
                _referenceManagerViewModel.SaveAndUpdateReferences();
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
            finally
            {
                // Closes whether or not saving succeeded; save errors are only logged.
                LoggedClose();
            }
        }

        private void OnSaveClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                PromptForOutstandingEdits();
                _referenceManagerViewModel.SaveReferences();
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
            finally
            {
                LoggedClose();
            }
        }

        private void PromptForOutstandingEdits()
        {
            if (!_referenceManagerViewModel.HasOutstandingEdits())
                return;

            var mode =
                _referenceManagerViewModel.CurrentMode == ReferenceManagerViewModel.EditMode.Add
                    ? Properties.Resources.ReferenceManagerDialog_Add
                    : Properties.Resources.ReferenceManagerDialog_Modify;

            var message = string.Format(
                Properties.Resources.ReferenceManagerDialog_PromptForOutstandingEdit,
                mode.ToLower(),
                _referenceManagerViewModel.CurrentReferenceName);

            var owner = new System.Windows.Interop.WindowInteropHelper(this).Handle;
            var result = MessageBox.Show(
                owner,
                message,
                Properties.Resources.ReferenceManager,
                MessageBoxButton.YesNo);

            // Yes applies the pending edit through AddModifyCommand before the save; No saves
            // without it.
            if (result == MessageBoxResult.Yes)
                _referenceManagerViewModel.AddModifyCommand.Execute(null);
        }

        private void OnCancelClicked(object sender, RoutedEventArgs e)
        {
            LoggedClose();
        }

        #endregion
    }
}

/*
 * Modal dialog that saves a custom formula through a service, with its state held in a
 * SaveFormulaViewModel set as DataContext. The constructor disables the dialog while a background
 * worker fetches libraries, categories, default author, relative types and Excel formats, and a
 * failed load shows an error and closes with DialogResult false. Save uppercases the name,
 * validates the text boxes and asks for confirmation through SaveFormulaManager, then saves on
 * another worker with the dialog disabled. A save that reports an overwrite warning offers Cancel
 * or Overwrite and reruns itself with the warning ignored. Closing disposes the view-model.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    public partial class SaveFormulaDialog : ModalDialog
    {
        /// <summary>
        /// EditProperties keeps the formula text and library read-only, so only the other
        /// properties can change.
        /// </summary>
        public enum Mode
        {
            Standard,
            EditProperties
        }

        public SaveFormulaDialog(CustomFormulaViewModel customFormulaViewModel, Mode mode, bool showQuickReportSaveOptions)
        {
            InitializeComponent();
            DataContext = new SaveFormulaViewModel(customFormulaViewModel, showQuickReportSaveOptions);
            if (mode == Mode.EditProperties)
            {
                Title = Properties.Resources.EditPropertiesTitle;
                FormulaTextBox.IsEnabled = false;
                FormulaTextBox.ToolTip = Properties.Resources.EditPropertiesFormulaTT;
                LibraryComboBox.IsEnabled = false;
                LibraryComboBox.ToolTip = Properties.Resources.EditPropertiesLibraryTT;
            }

            // The default name depends on whether the formula is a screening one.
            FormulaNameTextBox.Text = customFormulaViewModel.IsScreening ? "MY_CUSTOM_PE" : "CC_CUSTOM_PE"; // set default name

            Closed += SaveFormulaDialog_Closed;

            InitializeData();
        }

        /// <summary>
        /// Null if DataContext holds anything other than a SaveFormulaViewModel.
        /// </summary>
        private SaveFormulaViewModel ViewModel
        {
            get { return DataContext as SaveFormulaViewModel; }
        }

        private void InitializeData()
        {
            // The dialog stays disabled until the info arrives; every failure path closes it
            // instead of enabling it.
            IsEnabled = false;
            // Read on the UI thread so that DoWork uses only the captured bool, not the
            // view-model.
            var isScreening = ViewModel.CustomFormula.IsScreening;
            var worker = new ContextCheckingBackgroundWorker();
            worker.DoWork += (sender, args) => args.Result = ServiceManager.SaveFormulaInfo(new SaveFormulaInfoServiceArgs(isScreening));
            worker.RunWorkerCompleted += (sender, args) =>
            {
                try
                {
                    if (args.Error != null)
                    {
                        TPLogger.Error("Error getting save formula info", args.Error);
                        CloseOnError();
                        return;
                    }

                    var res = args.Result as SaveFormulaInfoResult;
                    // A missing result or either missing list counts as a failure; author,
                    // relative types and formats may still be null.
                    if (res == null || res.CustomLibraries == null || res.CustomCategories == null)
                    {
                        TPLogger.Error("No result from save formula info");
                        CloseOnError();
                        return;
                    }
                    ViewModel.SetInfo(res.CustomLibraries, res.CustomCategories, res.DefaultAuthor, res.RelativeTypes, res.ExcelFormats);
                    IsEnabled = true;
                }
                catch (Exception e1)
                {
                    TPLogger.Error("Error trying to launch save dialog", e1);
                    CloseOnError();
                }
            };
            worker.RunWorkerAsync();
        }
        
        /// <summary>
        /// Shows the error, then ends the dialog with a false result for the ShowDialog caller.
        /// </summary>
        private void CloseOnError()
        {
            FdsMessageBox.Show(Properties.Resources.SaveFormulaError);
            DialogResult = false;
            Close();
        }

        private void SaveFormulaDialog_Closed(object sender, EventArgs e)
        {
            var viewModel = ViewModel;
            if (viewModel != null)
            {
                viewModel.Dispose();
            }
        }
        
        private void SaveButtonClick(object sender, RoutedEventArgs e)
        {
            try
            {
                SaveFormula();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Called with true only from the overwrite prompt below, so the second service call skips
        /// the warning.
        /// </summary>
        private void SaveFormula(bool ignoreOverwriteWarning = false)
        {
            SaveFormulaViewModel viewModel = ViewModel;
            if (viewModel != null && viewModel.CustomFormula != null && !string.IsNullOrEmpty(viewModel.CustomFormula.Name))
            {
                // The name is uppercased in place on the view-model, so my_pe becomes MY_PE before
                // validation and the service call.
                viewModel.CustomFormula.Name = viewModel.CustomFormula.Name.ToUpper();
            }

            if (!ValidateInputs())
            {
                return;
            }

            // A false answer from the prompt drops the save and leaves the dialog open and
            // enabled.
            if (!SaveFormulaManager.PromptForCompletelyRedefined(viewModel.CustomFormula))
            {
                return;
            }
            var worker = new ContextCheckingBackgroundWorker();
            worker.DoWork += (o, e1) =>
            {
                // An argument that is not a CustomFormulaViewModel leaves Result null, which the
                // completion handler reports as ErrorSavingFormula.
                var formula = e1.Argument as CustomFormulaViewModel;
                if (formula == null)
                {
                    return;
                }

                e1.Result = SaveFormulaManager.SaveFormulaServiceCall(formula, ignoreOverwriteWarning);
            };

            worker.RunWorkerCompleted += (o, e1) =>
            {
                // Exceptions thrown in DoWork surface here; the dialog is re-enabled and their
                // message is shown.
                if (e1.Error != null)
                {
                    TPLogger.Error("Error saving formula", e1.Error);
                    IsEnabled = true;
                    FdsMessageBox.Show(e1.Error.Message);
                    return;
                }
                try
                {
                    IsEnabled = true;

                    var res = e1.Result as SaveFormulaResult;
                    if (res == null)
                    {
                        FdsMessageBox.Show(Properties.Resources.ErrorSavingFormula);
                        return;
                    }

                    if (res.ShowOverwriteWarning)
                    {
                        var options = new[] { Properties.Resources.Cancel, Properties.Resources.Overwrite };
                        // The options are Cancel at index 0 and Overwrite at index 1, so only
                        // Overwrite reruns the save; Cancel leaves the dialog open.
                        if (FdsMessageBox.Show(res.Message, options, 0, 0) == 1)
                        {
                            SaveFormula(true);
                        }
                    }
                    else if (res.IsSuccess)
                    {
                        // Setting DialogResult ends ShowDialog with true.
                        DialogResult = true;
                        Close();
                    }
                    else
                    {
                        FdsMessageBox.Show(res.Message);
                    }
                }
                catch (Exception e)
                {
                    TPLogger.Error(e);
                }
            };

            var viewModelBase = DataContext as SaveFormulaViewModel;
            if (viewModelBase == null)
            {
                return;
            }
            worker.RunWorkerAsync(viewModelBase.CustomFormula);
            // The dialog is disabled only once the worker has started; the completion handler
            // re-enables it before it looks at the result.
            IsEnabled = false;
        }

        private void CancelButtonClick(object sender, RoutedEventArgs e)
        {
            try
            {
                DialogResult = false;
                Close();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// The checks run in order and stop at the first failure, each with its own message: empty
        /// formula, then empty title, then disallowed characters.
        /// </summary>
        private bool ValidateInputs()
        {
            if (string.IsNullOrWhiteSpace(FormulaTextBox.Text))
            {
                FdsMessageBox.Show(Properties.Resources.FormulaIsRequired);
                return false;
            }
            //The Description is actually a title
            if (string.IsNullOrWhiteSpace(DescriptionTextBox.Text))
            {
                FdsMessageBox.Show(Properties.Resources.FormulaTitleIsRequired);
                return false;
            }
            //new regex text that matches anything that is not alphanumeric or an underscore:
            if (System.Text.RegularExpressions.Regex.IsMatch(FormulaTextBox.Text, @"[\W]"))
            {
                FdsMessageBox.Show(Properties.Resources.FormulaContainsInvalidChars);
                return false;
            }
            return true;
        }
    }
}

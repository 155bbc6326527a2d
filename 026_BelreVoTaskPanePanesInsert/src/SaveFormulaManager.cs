using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using System;
using System.ComponentModel;
using BelreVo.TaskPane.Panes.Insert.Properties;
using System.Windows;
using System.Windows.Interop;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// This class will be used for both saving new formulas as well as editing existing formula.
    /// </summary>
    internal static class SaveFormulaManager
    {
        /// <summary>
        /// This function will save the attributes of an input object of type CustomFormulaViewModel.
        /// </summary>
        public static void SaveFormula(CustomFormulaViewModel customFormulaViewModel, Action<CustomFormulaViewModel> runOnComplete, bool ignoreOverwriteWarning, bool showQuickReportSaveOptions)
        {
            // Check for if the entire alvatec formula has been modified.
            if (!PromptForCompletelyRedefined(customFormulaViewModel))
            {
                // Declining the redefinition prompt ends here, before any service call, so nothing
                // is saved and runOnComplete is never called.
                return;
            }

            // The service call runs on the worker thread, and the prompts and callback run in
            // RunWorkerCompleted, which BackgroundWorker raises on the thread that called
            // RunWorkerAsync.
            BackgroundWorker worker = new ContextCheckingBackgroundWorker();

            worker.DoWork += (sender, args) =>
            {
                // Call the service to save the formula
                var result = SaveFormulaServiceCall(customFormulaViewModel, ignoreOverwriteWarning);
                args.Result = result;
            };
            worker.RunWorkerCompleted += (sender, args) =>
            {
                try
                {
                    // On a worker error the failure is logged and shown to the user, and
                    // runOnComplete is not called, as with the other failures below.
                    if (args.Error != null)
                    {
                        TPLogger.Error("Error saving formula service", args.Error);
                        FdsMessageBox.Show(args.Error.Message);
                        return;
                    }

                    // A null or non-SaveFormulaResult result falls through to the callback as if
                    // the save had succeeded.
                    var result = args.Result as SaveFormulaResult;
                    if (result != null)
                    {
                        if (!result.IsSuccess)
                        {
                            if (result.ShowOverwriteWarning)
                            {
                                // The button order fixes the returned index: 0 is Cancel, 1 is
                                // Overwrite and 2 is Save As, so the checks below must change if
                                // this array is reordered.
                                var msgResult = FdsMessageBox.Show(result.Message, new string[] { Resources.Cancel, Resources.Overwrite, Resources.SaveAs }, 0u, 0u);
                                if (msgResult == 0u)
                                {
                                    // cancel out
                                    return;
                                }

                                if (msgResult == 1u)
                                {
                                    // Overwrite calls the whole save again with
                                    // ignoreOverwriteWarning set, so the redefinition prompt is
                                    // shown again and the callback runs from that inner call only.
                                    SaveFormula(customFormulaViewModel, runOnComplete,  true, showQuickReportSaveOptions); // try saving again (ignore the overwrite warning this time)
                                    return;
                                }

                                if (msgResult == 2u)
                                {
                                    SaveFormulaDialog(customFormulaViewModel, runOnComplete, showQuickReportSaveOptions); // Show dialog to save as new file name
                                    return;
                                }
                            }
                            else
                            {
                                // Any other failure shows the service message and skips the
                                // callback.
                                FdsMessageBox.Show(result.Message);
                                return;
                            }
                        }
                    }

                    // This is reached on success, and also when the overwrite prompt returns a
                    // value other than 0, 1 or 2.
                    runOnComplete(customFormulaViewModel);              // callback
                }
                catch (Exception ex)
                {
                    // Exceptions raised in the prompts or the callback are logged here so they
                    // don't escape the completion handler.
                    TPLogger.Error("Error saving formula", ex);
                }
            };

            worker.RunWorkerAsync();
        }

        /// <summary>
        /// This function will save the attributes of an input object of type CustomFormulaViewModel using dialog
        /// </summary>
        public static void SaveFormulaDialog(CustomFormulaViewModel customFormulaViewModel, Action<CustomFormulaViewModel> runOnComplete, bool showQuickReportSaveOptions)
        {
            var dialog = new Controls.SaveFormulaDialog(customFormulaViewModel, Controls.SaveFormulaDialog.Mode.Standard, showQuickReportSaveOptions);

            var windowHandle = new WindowInteropHelper(dialog);
            // Setting the owner to the Office window keeps the modal dialog tied to that window
            // instead of the pane.
            windowHandle.Owner = Globals.OfficeApplication.Hwnd;
          
            // only update if successfully saved the formula
            if (dialog.ShowModalDialog() == true && runOnComplete != null)
            {
                runOnComplete(customFormulaViewModel);
            }
        }


        /// <summary>
        /// This function will call ServciceManager to save the attributes of an input object of type CustomFormulaVieModel.
        /// </summary>
        public static SaveFormulaResult SaveFormulaServiceCall(CustomFormulaViewModel customFormulaViewModel, bool ignoreOverwriteWarning)
        {
            // This runs on the worker thread in SaveFormula, so it must not touch UI objects.
            var result = ServiceManager.SaveFormula(new SaveFormulaServiceArgs(
                customFormulaViewModel.Name,
                customFormulaViewModel.IsScreening,
                customFormulaViewModel.Description,
                customFormulaViewModel.Library,
                customFormulaViewModel.Analyst,
                customFormulaViewModel.Equivalence,
                customFormulaViewModel.Heading,
                customFormulaViewModel.LongDescription,
                customFormulaViewModel.Category,
                customFormulaViewModel.Date,
                customFormulaViewModel.RelativeType,
                customFormulaViewModel.ExcelFormat)
            {
                IgnoreOverwriteWarning = ignoreOverwriteWarning // Overwrites the formula quietly
            });

            if (result.IsSuccess)
            {
                // The caches are refreshed only after a successful save, so a rejected overwrite
                // leaves the cached version in place.
                UpdateCaches(customFormulaViewModel);
            }

            return result;
        }

        /// <summary>
        /// Remove formula from the cache and reload the cache as this formula has recently been altered
        /// </summary>
        private static void UpdateCaches(CustomFormulaViewModel customFormulaViewModel)
        {
            // Using a previous version of a formula that has since been redefined can produce unexpected results,
            // so this process ensures that we always use the newest version of a formula in Excel.
            FormulaFactory.RemoveFormula(customFormulaViewModel.Name, customFormulaViewModel.IsScreening);

            // Re-add saved formula to the cache so that the alternate views of Standard/Screening have access to it w/o refetching
            // And the data is up to date.
            FormulaFactory.GetFormulaSkipCache(customFormulaViewModel.Name, customFormulaViewModel.IsScreening, true);
        }

        /// <summary>
        /// This function will edit the properties of the selected formulas in the user's library or can be used to customize the attributes of the stock FFDs
        /// </summary>
        public static void EditPropertiesDialog(CustomFormulaViewModel customFormulaViewModel, Action<CustomFormulaViewModel> runOnComplete, bool showQuickReportSaveOptions)
        {
            var dialog = new Controls.SaveFormulaDialog(customFormulaViewModel, Controls.SaveFormulaDialog.Mode.EditProperties, showQuickReportSaveOptions);

            var windowHandle = new WindowInteropHelper(dialog);
            // Same owner setup as in SaveFormulaDialog.
            windowHandle.Owner = Globals.OfficeApplication.Hwnd;

            // only update if successfully saved the formula
            if (dialog.ShowModalDialog() == true && runOnComplete != null)
            {
                // Result of these boolean values depends on which  button is pressed on the Save formula dialog.
                // If the user presses the Save button the DialogResult is true else its false.
                if (dialog.DialogResult == true)
                {
                    runOnComplete(customFormulaViewModel);
                }
            }
        }

        /// <summary>
        /// Returns false only when the formula is completely redefined and the user answers
        /// anything but Yes; otherwise saving may go ahead.
        /// </summary>
        public static bool PromptForCompletelyRedefined(CustomFormulaViewModel customFormulaViewModel)
        {
            if (customFormulaViewModel.IsCompletelyRedefined)
            {
                // The prompt text is built from two resource strings with the formula name placed
                // between them.
                if (FdsMessageBox.ShowYesNo((Resources.SaveFormulaManagerDialog1 + customFormulaViewModel.Name + Resources.SaveFormulaManagerDialog2), 1u, 1u) != FdsMessageBox.YesNo.Yes)
                {
                    return false;
                }
            }

            return true;
        }
    }
}

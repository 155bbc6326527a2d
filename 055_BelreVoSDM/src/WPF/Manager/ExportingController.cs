/*
 * Sends a selected source from a document to Excel, either through a visible formula builder or
 * through a subclass-specific export. SendSource runs under a progress bar and first checks
 * CanSendSource. It then tries SendToVisibleFormulaBuilder, and only when that returns false does
 * it log usage, time the subclass's SendSourceImpl and refocus the document viewer.
 * SendFormulaToExcel pushes the builder's formula through a late-bound COM call and asks before
 * overwriting a non-empty cell. It then clears the builder and, depending on settings, activates
 * the Excel window.
 */
using System;
using System.Reflection;
using System.Windows;
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.ViewModels;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using BelreVo.Interop.VBA;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.WPF.ViewModels.Document;
using DMUtilities;

namespace BelreVo.SDM.WPF.Manager
{
    public abstract class ExportingController
    {
        protected readonly SdmWindowViewModel SdmWindowViewModel;
        protected readonly DocumentViewModel Document;
        /// <summary>
        /// The block argument is used only on the formula-builder path; SendSourceImpl receives
        /// just the operator and the two flags.
        /// </summary>
        public void SendSource(string newOperator, bool allTheWay, bool isContext, TextExtent block)
        {
            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                // Returning inside the using block still disposes the progress bar.
                if (!CanSendSource())
                {
                    Logger.LogInfo("Cannot send data to excel becasuse CanSendSource returns false");
                    return;
                }

                // True covers both a finished formula-builder send and a rejected context send, so
                // neither case reaches the usage logging or SendSourceImpl below.
                if (SendToVisibleFormulaBuilder(newOperator, allTheWay, isContext, block))
                {
                    // If return value is true, this means formula builder is visible, just return, no need to do the next steps
                    // Otherwise events will be logged twice. 
                    return;
                }
                UsageLogger.Log(SdmUsageEvent.SendToExcel);
                if (!string.IsNullOrWhiteSpace(AppEnvironment.Instance.SettingsViewModel.FormulaAdjustment))
                {
                    UsageLogger.Log(SdmUsageEvent.AdjustedFormula);
                }

                System.Diagnostics.Stopwatch sw = System.Diagnostics.Stopwatch.StartNew();
                SendSourceImpl(allTheWay, newOperator, isContext);
                sw.Stop();
                Logger.LogInfo($"The overall export to Excel of class {this.GetType().Name} took {sw.ElapsedMilliseconds}ms");

                // The viewer regains focus only when settings say not to activate the target app;
                // ActivateExcelApp reads the same setting.
                if (!AppEnvironment.Instance.SettingsViewModel.ShouldActivateTargetAppOnExport)
                {
                    Document.FocusOnDocumentViewer(); 
                }
            }
        }

        protected BelreVo.SDM.BeldeRix.LinkLibWrapper LinkLibWrapper = new BelreVo.SDM.BeldeRix.LinkLibWrapper(); 

        protected ExportingController(SdmWindowViewModel sdmWindowViewModel, DocumentViewModel document)
        {
            this.SdmWindowViewModel = sdmWindowViewModel;
            this.Document = document;
        }

        /// <summary>
        /// Returns true whenever the caller should stop. Example: source mode, builder active,
        /// isContext false, alltheway false appends the link and returns true. With alltheway true
        /// it returns SendFormulaToExcel's result, which is false only when LinkedParts is null. It
        /// returns false outside source mode, when the builder should not receive, or on an
        /// exception.
        /// </summary>
        protected bool SendToVisibleFormulaBuilder(string newOperator, bool alltheway, bool isContext, TextExtent block)
        {
            try
            {
                bool retVal = false; 
                if (Document.CurrentNavigationMode != NavigationMode.SourceDocument)
                {
                    return false;
                }

                if (SdmWindowViewModel.FormulaBuilderViewModel.ShouldSendToFormulaBuilder)
                {
                    if (isContext)
                    {
                        // cannot do a context operator to visible form builder
                        // reject the call 
                        return true;
                    }
                    var sourceDescription = Document.GetSource(block);

                    if (alltheway)
                    {
                        retVal = SendFormulaToExcel(SdmWindowViewModel.FormulaBuilderViewModel);
                    }
                    else
                    {
                        SdmWindowViewModel.FormulaBuilderViewModel.AppendLink(sourceDescription, newOperator);
                        retVal = true;
                    }
                }

                return retVal;
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to send to visible formula builder", e);
                return false;
            }
        }

        /// <summary>
        /// Called only after CanSendSource allowed the send and the formula builder did not take
        /// it.
        /// </summary>
        protected abstract void SendSourceImpl(bool allTheWay, string newOperator, bool isContext);

        protected virtual bool CanSendSource()
        {
            return true;
        }

        protected virtual void ActivateExcelApp()
        {
            if (AppEnvironment.Instance.SettingsViewModel.ShouldActivateTargetAppOnExport)
            {
                // The window is found by the Excel main window class name with no title filter.
                System.IntPtr excel = Win.FindWindow("XLMAIN", null);
                LinkLibWrapper.DMActivateWindow(excel);
            }
        }

        /// <summary>
        /// Returns false only when the builder has no linked parts. The COM error path and
        /// exceptions both return true, so the caller treats the send as done either way.
        /// </summary>
        protected bool SendFormulaToExcel(FormulaBuilderViewModel formulaBuilderViewModel)
        {
            try
            {
                var linkAppObj = formulaBuilderViewModel.LinkLibPublic.XLCOMObj();
                var moveActiveCell = formulaBuilderViewModel.LinkLibPublic.MoveDownXL;
                var linkedParts = formulaBuilderViewModel.LinkedParts;

                if (linkedParts == null)
                {
                    return false;
                }

                var tempVar = formulaBuilderViewModel.LinkLibPublic.VarFromLinkedParts(linkedParts, "", false, false);

                // Slots 3 and 5 are marked by-ref so the COM method can write back the error text
                // into args[3] and the current cell contents into args[5], as read below.
                var modifiers = new ParameterModifier(6);
                modifiers[5] = modifiers[3] = true;
                object[] args = { formulaBuilderViewModel.Formula, tempVar, moveActiveCell, "", false, "" };
                // The COM result is negated here to give ret; the retry after confirmation negates it
                // the same way.
                bool ret = !Convert.ToBoolean(linkAppObj.GetType().InvokeMember("UpdateFromXLinkApp2",
              BindingFlags.InvokeMethod, null, linkAppObj, args, new[] { modifiers }, null, null));

                // A non-empty args[5] means the target cell held data. Confirming repeats the same
                // call with only the overwrite flag args[4] changed to true.
                if (ret && !args[5].Equals(""))
                {
                    if (MessageBox.Show("The target cell in Excel is not empty. Replace current contents?\nCurrent contents: " + args[5], "Cell is not Empty",
                          MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) == MessageBoxResult.Yes)
                    {
                        args[4] = true;
                        ret = !Convert.ToBoolean(linkAppObj.GetType().InvokeMember("UpdateFromXLinkApp2",
                      BindingFlags.InvokeMethod, null, linkAppObj, args, new[] { modifiers }, null, null));
                    }
                }

                // On a reported error the builder is not cleared and Excel is not activated.
                if (ret && !args[3].Equals(""))
                {
                    MessageBox.Show("Failed send formula due to following error: " + args[3], "Failed to Send Formula",
                          MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK);
                    return true;
                }

                // Apparently text may need to be re-entered after returning to Excel
                // If needed, look at FDSBHO::SendFormulaToExcel.
                formulaBuilderViewModel.ClearFormulaCommand.Execute(null);

                ActivateExcelApp();

                UsageLogger.Log(SdmUsageEvent.SaveLinkedItemToExcel);

                return true;
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to send linked item due to following error:" + e.Message, e);
                return true;
            }
        }
    }
}

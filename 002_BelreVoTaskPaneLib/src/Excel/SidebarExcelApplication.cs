/*
 * Wraps an Excel interop Application for the task pane. It checks the app before handing it out,
 * runs formula evaluation on the main thread when called from another thread, formats values with
 * the active cell's number format, and creates helper objects bound to the same app. ExcelApp,
 * AppIsValid, Evaluate, IsThreadSta and Hwnd are inherited from ExcelApplication.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Lib.Excel
{
    public class SidebarExcelApplication : ExcelApplication
    {
        public SidebarExcelApplication(Application app)
            : base(app)
        {
        }

        public Application GetApp()
        {
            try
            {
                // An invalid app and an exception thrown by the check both end in the exception
                // below; only the exception case is logged first.
                if (AppIsValid())
                {
                    return ExcelApp;
                }
            }
            catch (Exception e)
            {
                TPLogger.Error("Error getting application", e);
            }

            throw new Exception("No Excel Application reference found");
        }

        public string SafeEvaluate(string input)
        {
            // Null, empty or whitespace input is returned unchanged, without calling Excel.
            if (string.IsNullOrWhiteSpace(input))
            {
                return input;
            }

            // An STA thread calls Evaluate directly; any other thread goes through
            // MainThread.Send.
            if (IsThreadSta)
            {
                return Evaluate(input);
            }

            // The callback cannot return a value, so the result comes back through this holder.
            var arg = new EvaluateArg { input = input };

            MainThread.Send(
                o =>
                {
                    try
                    {
                        var evaluateArg = o as EvaluateArg;
                        if (evaluateArg == null) return;

                        evaluateArg.result = Evaluate(evaluateArg.input);
                    }
                    catch (Exception e)
                    {
                        // The error is only logged, so result stays null and the caller receives
                        // null.
                        TPLogger.Warn("Error evaluating expression " + input, e);
                    }
                },
                arg);
            return arg.result;
        }

        public string FormattedString(string value)
        {
            try
            {
                string numberFormat = ExcelApp.ActiveCell.NumberFormat.ToString();
                // Trailing spaces in the Text output are trimmed before regional formatting, which
                // keeps the currency symbol.
                var text = ExcelApp.WorksheetFunction.Text(
                                        value, numberFormat)
                                    .TrimEnd();

                return RegionalSettings.FormatRegionalData(text, RegionalSettingsOptions.PreserveCurrencySymbol);
            }
            catch
            {
                // Any failure, whether reading the number format, calling Text or formatting,
                // returns the input unchanged.
                return value;
            }
        }

        public void GiveExcelFocus()
        {
            WinApi.SetFocus(Hwnd);
        }

        public ExcelCutCopyModeMonitor NewCutCopyModeMonitor()
        {
            return new ExcelCutCopyModeMonitor(ExcelApp);
        }

        public ExcelDisableEvents DisableEvents()
        {
            return new ExcelDisableEvents(ExcelApp);
        }

        private class EvaluateArg
        {
            public string input;
            public string result;
        }
    }
}

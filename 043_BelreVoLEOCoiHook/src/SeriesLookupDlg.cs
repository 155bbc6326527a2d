/*
 * Opens the Series Lookup HTML dialog and places the returned series data in the workbook. Run
 * refuses to start while a data placement is running, and it records the current selection before
 * the dialog opens. LaunchHtmlDialog shows the dialog modally and parses its first result as JSON
 * into OutputData. Any failure is logged and ends the run without placing data.
 */
using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Platform.Dialogs;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.LEO.CoiHook.Properties;
using BelreVo.Utilities.Office.Excel;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook
{
    /// <summary>
    /// Runs the Series Lookup dialog.
    /// </summary>
    internal static class SeriesLookupDlg
    {

        /// <summary>
        /// Executes method containing logic for running dialog.
        /// </summary>
        /// <param name="owner">The parent window</param>
        /// <param name="excel">The parent application</param>
        /// <param name="director">The parent plug-in</param>
        internal static void Run(IntPtr owner, LeoExcelApp excel, ICoiDirectorInternal director)
        {
            try
            {
                // Returns without opening the dialog while another placement is still under way.
                if (DataPlacementHelper.IsDataPlacementInProgress)
                {
                    return;
                }
                // The "as" cast leaves this null when the selection is not a range, such as a
                // chart.
                DataPlacementHelper.OriginalSelection = excel.Selection as Excel.Range;
                var outputData = LaunchHtmlDialog(owner);
                // A null result, a null Output or an empty Output list is logged and treated as
                // nothing to place.
                if (outputData == null || outputData.Output == null || outputData.Output.Count == 0)
                {
                    Log.Warn("There was no series data available to site!");
                    return;
                }
                DataPlacementHelper.InsertWithPrompt(outputData, excel, director, owner);
            }
            catch (Exception e)
            {
                // Every exception is logged here and not rethrown, so callers never see a failure.
                Log.Error("Error using Series Lookup", e);
            }
        }

        /// <summary>
        /// Returns null on setup failure, on cancel or empty results, and on any error while
        /// showing or parsing.
        /// </summary>
        private static OutputData LaunchHtmlDialog(IntPtr owner)
        {
            // The using block disposes the form on every return path.
            using (var form = new HtmlDialog())
            {
                try
                {
                    form.Service = "series-lookup";
                    form.Url = "excel";
                    form.StartHidden = true;
                    form.Owner = owner;
                }
                catch (Exception e)
                {
                    Log.Error("Error creating the HtmlDialog", e);
                    return null;
                }
                try
                {
                    form.ShowModal();
                    // A null DialogResults and an empty one both count as no result.
                    if ((form.DialogResults?.Length ?? 0) == 0)
                    {
                        return null;
                    }
                    // Only the first result string is parsed; any further entries are ignored.
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<OutputData>(form.DialogResults[0]);
                }
                catch (Exception e)
                {
                    Log.Error("Error showing the HtmlDialog", e);
                    return null;
                }
            }
        }
    }
}

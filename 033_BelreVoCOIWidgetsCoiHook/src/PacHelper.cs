/*
 * Gates mapped refresh actions behind a project-code session check. An action ID found in the map
 * triggers a service request; if the session is not valid, the PAC dialog is shown. The action is
 * then resubmitted to the director under its mapped ID. CoiHandler calls IsPacAction before
 * ProcessPacAction. Executor and PacDialog can be replaced through their setters, and the default
 * executor is created once and cached.
 */
using BelreVo.Interop.DataService;
using BelreVo.Platform.Dialogs;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using System;
using System.Collections.Generic;

namespace BelreVo.COIWidgets.CoiHook
{
    internal static class PacHelper
    {
        private const string PacApiServiceName = "pac-api";
        private const string PacUiServiceName = "pac";
        private static IExecutor _executor;
        private static HtmlDialog _htmlDialog;

        internal static IExecutor Executor
        {
            get => _executor ?? (_executor = new ExecutorClass());
            set => _executor = value;
        }

        internal static HtmlDialog PacDialog
        {
            // Unlike Executor, the default dialog is not cached. Each read with nothing set
            // returns a new HtmlDialog, which ShowPacDialog disposes after use.
            get => _htmlDialog ?? new HtmlDialog();
            set => _htmlDialog = value;
        }

        /// <summary>
        /// Keys are the incoming PAC action IDs and values are the IDs actually submitted after the
        /// check. Lookups use the default comparer, so they are case-sensitive.
        /// </summary>
        private static readonly Dictionary<string, string> PacActionMap = new Dictionary<string, string>
        {
            {"Pac.HarmonizedRefreshWorkbook","HarmonizedRefresh.Workbook"},
            {"Pac.HarmonizedRefreshWorksheet","HarmonizedRefresh.Worksheet"},
            {"Pac.HarmonizedRefreshSelection","HarmonizedRefresh.Selection"},
            {"Pac.RefreshFds","ExcelLink.RecalcAll"},
            {"Pac.RefreshAgExcel","APWAgRefresh.Workbook"},
            {"Pac.RefreshAfExcel","APWAfRefresh.Workbook"},
            {"Pac.RefreshAfAgWordPpt","APW.UpdateAllAfAgWordPpt"},
            {"Pac.RefreshAgWordPpt","APW.UpdateAllAgWordPpt"},
            {"Pac.RefreshAfWordPpt","APW.UpdateAllAfWordPpt"},
            {"Pac.RefreshSelectionAgWordPpt","APW.UpdateSelectedAgWordPpt"},
            {"Pac.RefreshSelectionAfWordPpt","APW.UpdateSelectedAfWordPpt"},
            {"Pac.RefreshAllAg","Graph.UpdateAllAGs"},
            {"Pac.RefreshSelectedAg","Graph.APWUpdateAG"},
            {"Pac.DownloadFile","ExcelLink.DownloadFile"}
        };

        public static bool IsPacAction(string actionId)
        {
            return PacActionMap.ContainsKey(actionId);
        }

        private static bool IsSessionValid()
        {
            // A request to the pac-api service. Only status 200 counts as a valid session; any
            // other code makes ProcessPacAction show the dialog.
            var request = Executor.CreateRequest(PacApiServiceName, string.Empty);
            var response = Executor.Execute(request);
            Log.Info("PAC Session validity response code : " + response.StatusCode);
            return response.StatusCode == 200;
        }

        public static void ShowPacDialog()
        {
            try
            {
                using (var htmlDialog = PacDialog)
                {
                    htmlDialog.Service = PacUiServiceName;
                    htmlDialog.Url = string.Empty;
                    OfficeWindow.GetActiveOfficeWindow(OfficeUtilities.GetCoiDirectorInternal(), out var hWnd);
                    htmlDialog.Owner = hWnd;
                    htmlDialog.ShowModal();
                }
            }
            catch (Exception ex)
            {
                Log.Error("Error occurred while showing the PAC dialog", ex);
            }
        }

        public static void ProcessPacAction(string actionId)
        {
            // The session is checked at most twice, once before and once after the dialog. The
            // user gets one chance to enter a code before the error is shown and the action is
            // dropped.
            if (!IsSessionValid())
            {
                Log.Info($"Performing PAC check for the Action ID: {actionId}");
                ShowPacDialog();
                if (!IsSessionValid())
                {
                    CustomDialog.ShowError("A valid project code is required for BelreVo to complete the refresh. Please enter a valid project code and try again.");
                    return;
                }
            }
            string newActionId = null;
            try
            {
                // When the ID is not in the map, the exception is caught straight away. Execution
                // then continues with newActionId still null, and that null is what gets submitted
                // below.
                if (!PacActionMap.TryGetValue(actionId, out newActionId))
                {
                    throw new ArgumentException("ActionID is invalid or not found in the PacActionMap", nameof(actionId));
                }
            }
            catch (ArgumentException)
            {
                Log.Error("ActionID is invalid or not found in the PacActionMap");
            }
            Log.Info("New ActionID after PAC check :" + newActionId);
            CoreOfficeIntegration.SubmitAction(OfficeUtilities.GetCoiDirectorInternal(), newActionId, true);
        }
    }
}

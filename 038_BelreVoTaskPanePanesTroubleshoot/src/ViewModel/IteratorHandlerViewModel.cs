/*
 * Maps a troubleshooting label chosen in the sidebar to a refresh or download action and submits
 * that action as an event to the CoiDirector batcher. Run logs a sidebar event for the label and
 * passes a fixed action id to ExecuteCoiAction, which checks the connection first. Failures in
 * either method are written to the tree log instead of propagating.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using System;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class IteratorHandlerViewModel
    {
        /// <summary>
        /// The garbage collection step runs before the switch, so it happens even for a label that
        /// matches no case. Labels must equal the case strings exactly; any other value falls to
        /// default and does nothing.
        /// </summary>
        public static void Run(string type)
        {
            GarbageCollector.CollectGarbage();

            try
            {
                switch (type)
                {
                    case "Refresh All ActiveGraphs":
                        TPLogger.LogSidebarEvent("HelpTabEventTimer.RefreshAG");
                        ExecuteCoiAction("APWAgRefresh.Workbook");
                        break;
                    case "Refresh All ActiveFields":
                        // When the feature is inactive, the method returns without logging the
                        // sidebar event or any message, so the user sees nothing happen.
                        if (!AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsExcel"))
                        {
                            return;
                        }
                        TPLogger.LogSidebarEvent("HelpTabEventTimer.RefreshAF");
                        ExecuteCoiAction("APWAfRefresh.Workbook");
                        break;
                    case "Refresh All =FDS Codes":
                        TPLogger.LogSidebarEvent("HelpTabEventTimer.RefreshAllFdsCodes");
                        ExecuteCoiAction("ExcelLink.RecalcAll");
                        break;
                    case "Refresh Selection":
                        TPLogger.LogSidebarEvent("HelpTabEventTimer.RefreshSelected");
                        ExecuteCoiAction("HarmonizedRefresh.Selection");
                        break;
                    case "Refresh Worksheet":
                        TPLogger.LogSidebarEvent("HelpTabEventTimer.RefreshWorksheet");
                        ExecuteCoiAction("HarmonizedRefresh.Worksheet");
                        break;
                    case "Refresh Workbook":
                        TPLogger.LogSidebarEvent("HelpTabEventTimer.RefreshWorkbook");
                        ExecuteCoiAction("HarmonizedRefresh.Workbook");
                        break;
                    case "Data Downloading":
                        TPLogger.LogSidebarEvent("HelpTabEventTimer.DataDownloading");
                        ExecuteCoiAction("ExcelLink.DownloadFile");
                        break;
                    default:
                        break;
                }
            }
            catch (Exception Ex)
            {
                TreeLogViewModel.Current.AddMessage("Run event timer exception " + type + " " + Ex.Message);
            }
        }

        /// <summary>
        /// Builds one event that carries actionId and hands it to the batcher. Nothing is returned,
        /// so every outcome is reported only through the tree log.
        /// </summary>
        private static void ExecuteCoiAction(string actionId)
        {
            // The connection check comes first, so no event is built or submitted while offline.
            if (!FdsApi.IsOnline())
            {
                TreeLogViewModel.Current.AddMessage("ERROR: Action requires BelreVo connection");
                return;
            }
            try
            {
                // The as-cast yields null when the director does not implement the batcher
                // interface or is null, and the else branch reports that case instead of throwing.
                ICoiDirectorBatcher batcher = Globals.CoiDirector as ICoiDirectorBatcher;
                if (batcher != null)
                {
                    ICoiEvent coiEvent = new CoiEventImplClass();
                    coiEvent.ActionID = actionId;
                    batcher.SubmitEvent(coiEvent);
                }
                else
                {
                    TreeLogViewModel.Current.AddMessage(actionId + ": Failed to get reference to CoiDirector batcher.");
                }
            }
            catch (Exception Ex)
            {
                // Concatenating the exception itself records its full ToString text, including
                // type and stack trace, unlike Run, which logs only Ex.Message.
                TreeLogViewModel.Current.AddMessage(actionId + ": " + Ex);
            }
        }

    }
}

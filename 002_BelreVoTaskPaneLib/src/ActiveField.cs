/*
 * Finds the head cell of the active field that holds Excel's current cell. It posts an
 * "APW.GetAFParentAddress" event through the CoiDirector and reads the event's RESULT and
 * PARENTADDRESS properties. The public methods check for an active cell first and then go through
 * GetActiveFieldMetaData. Any exception is logged and turned into null or false.
 */
using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Lib
{
    public static class ActiveField
    {
        /// <summary>
        /// Returns true only when the event reports success and gives a non-empty address. If
        /// RESULT is true but the address is empty, the out value is that empty string and the
        /// result is false.
        /// </summary>
        private static bool GetActiveFieldMetaData(out string headCellAddress)
        {
            headCellAddress = null;
            try
            {
                // Fetch active field parent address
                var evt = new CoiEventImplClass() as ICoiEvent;
                if (evt == null) return false;
                evt.ActionID = "APW.GetAFParentAddress";
                Globals.CoiDirector.PostCoiEvent(evt);
                // Unboxing a missing or non-bool RESULT throws, and the catch below turns that
                // into false.
                if (!(bool)evt.GetProperty("RESULT")) return false;
                headCellAddress = evt.GetProperty("PARENTADDRESS") as string;
                return !string.IsNullOrEmpty(headCellAddress);
            }
            catch (Exception exception)
            {
                TPLogger.Error(string.Format("Error fetching active field parent address"), exception);
            }
            return false;
        }

        /// <summary>
        /// Returns the head cell Range object of the currently selected data field
        /// </summary>
        public static Range GetActiveFieldHeadCell()
        {
            try
            {
                if (Globals.ExcelApplication.ActiveCell == null) return null;

                string parentAddress;
                var gotHeadCellAddress = GetActiveFieldMetaData(out parentAddress);
                // The parent address is resolved on the worksheet that holds the active cell.
                return gotHeadCellAddress ? ((_Worksheet)Globals.ExcelApplication.ActiveCell.Worksheet).Range[parentAddress] : null;
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
            return null;
        }

        /// <summary>
        /// Checks if the active cell is part of the currently selected AF
        /// </summary>
        public static bool IsActiveCellInActiveFieldArray(out string headCellAddress)
        {
            headCellAddress = null;
            try
            {
                // Dont even bother if there are no cells selected 
                if (Globals.ExcelApplication.ActiveCell == null) 
                    return false;

                // Same lookup as GetActiveFieldHeadCell, but only the address comes back; true
                // means the event reported a non-empty parent address.
                return GetActiveFieldMetaData(out headCellAddress);
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
            return false;
        }

        /// <summary>
        /// Restores the selected data field to the original state
        /// </summary>
        public static void RevertActiveField()
        {
            try
            {
                Globals.PaneManager.GiveFocus();
                var headCell = GetActiveFieldHeadCell();
                if (headCell == null) return;
                // The head cell is selected before the restore action runs, so Excel's selection
                // is that cell when the action executes. With no head cell, nothing is selected or
                // restored.
                headCell.Select();
                Coi.ExecuteCoiAction("APW.RestoreSelectedDataFields");
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }
    }
}

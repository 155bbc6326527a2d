/*
 * Groups a change in an Excel application into one undo entry through the undo/redo controller
 * that DMFactory returns. The constructor fetches the controller, subscribes an UndoHandler under
 * "OfficeUndo" and then captures the targeted range with the entry text. Dispose calls
 * SetGenericUndo to close that entry, so a using block placed around the change gives the needed
 * capture-then-set order. The readonly _connected flag gates every call to the controller.
 * Failures in construction are logged rather than thrown, and they leave later calls as no-ops.
 */
using System;
using DMInterfaces;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Win32.SafeHandles;
using System.Runtime.InteropServices;
using System.Security;

namespace BelreVo.Utilities.Office
{

    public class UndoConnector: IDisposable
    {
        readonly IRedoUndoController Undo;
        /// <summary>
        /// Set to true only after a controller was found and subscribed. Every method that calls
        /// the controller returns early while this is false.
        /// </summary>
        readonly bool _connected;
        readonly ExcelApplication _excelApplication;

        #region Constructor/Exit

        public UndoConnector(OfficeApplication officeApplication, string undoEntryText, Microsoft.Office.Interop.Excel.Range targetedRange)
        {
            try
            {
                // Kept for BeginUndo(string), which reads ActiveCell from it. A non-Excel
                // application leaves it null.
                _excelApplication = officeApplication as ExcelApplication;
                var undoConnector = DMFactory.Factory.GetUndoRedoController(officeApplication as Microsoft.Office.Interop.Excel.Application);
                if (undoConnector != null)
                {
                    Undo = undoConnector;
                    var undoHandler = new UndoHandler();
                    // The subscription name "OfficeUndo" is the same string that the handler's
                    // DMProductName returns.
                    Undo.Subscribe("OfficeUndo", undoHandler);
                    _connected = true;
                    // The capture runs after _connected is set because BeginUndo returns early
                    // without it. If the capture throws, the catch below logs the error, but
                    // _connected is already true, so Dispose still calls SetGenericUndo.
                    BeginUndo(targetedRange, undoEntryText);
                }
                else
                {
                    OfficeLogger.Error("Failed to subscribe to the Undo/Redo engine.");
                }
            } catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        void BeginUndo(Microsoft.Office.Interop.Excel.Range range, string undoEntryText)
        {
            if (!_connected)
                return;

            OfficeLogger.Debug($"About to undo entry for range {range.SafeGetAddress()}");
            Undo.CaptureGenericUndo(range, undoEntryText);
        }

        /// <summary>
        /// Use when the targeted range is not known
        /// </summary>
        void BeginUndo(string undoEntryText)
        {
            BeginUndo(_excelApplication.ActiveCell, undoEntryText);
        }

        #endregion

        #region Undo/Redo Updates

        void EndUndo()
        {
            if (!_connected)
                return;
            Undo.SetGenericUndo();
        }

        void ClearStacks()
        {
            if (!_connected)
                return;
            Undo.ClearStacks();
        }
        
        #endregion

        public void Dispose()
        {
            // Closes the entry that the constructor opened with CaptureGenericUndo. It does
            // nothing when construction found no controller.
            EndUndo();
        }

        /// <summary>
        /// Undo Handler (Redo Handler)
        /// This class will be called when user is start undo or redo before any action is performed
        /// CANNOT BE MODIFIED!!!
        /// </summary>
        [ComVisible(true)]
        [ProgId("OfficeUtilities.UndoHandler")]
        [ClassInterface(ClassInterfaceType.AutoDispatch)]
        [Guid("428D53DF-101F-400B-A9F4-DF592BF98DAD")]
        public class UndoHandler : IRedoUndoHandler
        {
            #region IRedoUndoHandler Members

            public string DMProductName
            {
                // Returns the same name that the constructor passes to Subscribe.
                get { return "OfficeUndo"; }
            }

            public void RunMacro(string macroName)
            {
                throw new NotImplementedException();
            }

            public bool DoNotAutoColor(int color)
            {
                throw new NotImplementedException();
            }

            #endregion     
        }
       

    }
}

using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Forms;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.TaskPane.Popout.Model;

namespace BelreVo.TaskPane.DockingContainer
{
	/// <summary>
    /// This docking manager subclasses DockingManager to provide the ability to 
	/// dock our container to the right or left hand side of an Excel 2013 workbook.
    /// </summary>
    internal sealed class Excel15DockingManager : DockingManager
    {
        #region Members
        /// <summary>
        /// Monitor which captures when an active embedded workbook becomes inactive
        /// </summary>
        private ExcelIsActiveWorkbookEmbeddedMonitor _isActiveWorkbookMonitor;
        #endregion

        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public Excel15DockingManager()
        {
            IsSingleDocumentInterface = true;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Prepares this object for interaction with the rest of the docking system
        /// </summary>
        /// <param name="containerToDock">The form to dock</param>
        public override void Setup(Form containerToDock)
        {
            base.Setup(containerToDock);

            try
            {
                // A failure to create the monitor is only logged; the manager then works without
                // embedded-workbook tracking.
                _isActiveWorkbookMonitor = AppDependentObjectFactory.NewExcelIsActiveWorkbookEmbeddedMonitor();
                _isActiveWorkbookMonitor.IsActiveWorkbookEmbeddedChanged += ActiveWorkbookEmbeddedChanged;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Shuts down this object
        /// </summary>
        public override void Shutdown()
        {
            try
            {
                // If Setup failed the monitor is null; the resulting exception is logged and base
                // shutdown still runs.
                _isActiveWorkbookMonitor.IsActiveWorkbookEmbeddedChanged -= ActiveWorkbookEmbeddedChanged;
                _isActiveWorkbookMonitor.Dispose();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            base.Shutdown();
        }
        /// <summary>
        /// Event handler for when an embedded workbook's embedded state changes
        /// </summary>
        /// <param name="sender">The event sender</param>
        /// <param name="e">The event arguments</param>
        [SuppressMessage("Microsoft.Usage", "CA2208:InstantiateArgumentExceptionsCorrectly")]
        private void ActiveWorkbookEmbeddedChanged(object sender, EventArgs e)
        {
            try
            {
                // Reattaches the container to the active window whenever a workbook switches
                // between embedded and not embedded.
                ReparentContainerToCurrentWindow(((ExcelApplication)Globals.ExcelApplication).ActiveWindowCaption);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        
        protected override void SetDocumentArea()
        {
            var documentAreaHandle = MainWindowHandle.FindWindowEx(IntPtr.Zero, "XLDesk",
                                                                         IntPtr.Zero);

            if (DocumentAreaDockable != null)
            {
                DocumentAreaDockable.Reset(documentAreaHandle);
            }
            else
            {
                DocumentAreaDockable = new OfficeDocumentArea(this, documentAreaHandle);
            }
        }
        #endregion
    }
}

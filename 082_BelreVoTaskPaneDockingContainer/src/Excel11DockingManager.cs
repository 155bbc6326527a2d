using System;
using BelreVo.TaskPane.Popout.Model;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.DockingContainer
{
    /// <summary>
    /// This docking manager subclasses DockingManager to provide the ability to dock
    /// our container to the right or left hand side of an Excel >= 2003 workbook.
    /// </summary>
    internal sealed class Excel11DockingManager : DockingManager
    {

		#region Members
        /// <summary>
        /// Cached after the first successful lookup; a zero value means "not found yet" and
        /// triggers another search.
        /// </summary>
        private IntPtr _formulaBarHandle = IntPtr.Zero;
		#endregion

		#region Properties
        /// <summary>
        /// Lazy-loaded property which holds the handle of the formula
        /// bar window
        /// </summary>
        private IntPtr FormulaBarHandle
        {
            get
            {
                if (_formulaBarHandle == IntPtr.Zero)
                {
                    // Searched again on every access until found, because the formula bar child
                    // may not exist yet.
                    _formulaBarHandle = MainWindowHandle.FindWindowEx(IntPtr.Zero,
                                                                                    "EXCEL<",
                                                                                    IntPtr.Zero);
                }
                return _formulaBarHandle;
            }
        }


		#endregion

        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public Excel11DockingManager()
        {
            // This manager serves Excel when it reports multiple documents in one window.
            IsSingleDocumentInterface = false;
        }
        #endregion

        #region Methods
        protected override void SetDocumentArea()
        {
            // The workbook area is the "XLDesk" child of the main window.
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
        /// <summary>
        /// Handles positioning ourselves
        /// </summary>
        protected override void PositionDockedContainer()
        {
            // After docking, the container is placed in z-order relative to the formula bar
            // without moving, resizing or activating either window.
            base.PositionDockedContainer();

            if (!FormulaBarHandle.Equals(IntPtr.Zero))
            {
                Container.Handle.SetWindowPos(FormulaBarHandle, 0, 0, 0, 0, SWP.NOACTIVATE |
                                                                            SWP.NOSIZE |
                                                                            SWP.NOMOVE);
            }
        }

        /// <summary>
        /// Event handler for when our container form gets activated
        /// </summary>
        /// <param name="sender">The event sender</param>
        /// <param name="e">The event arguments</param>
        protected override void ContainerActivated(object sender, EventArgs e)
        {
            base.ContainerActivated(sender, e);

            // A floating container is left where it is; only a docked one is reordered against the
            // formula bar.
            if (!FormulaBarHandle.Equals(IntPtr.Zero) && DockPos != DockPosition.Floating)
            {
                Container.Handle.SetWindowPos(FormulaBarHandle, 0, 0, 0, 0, SWP.NOACTIVATE |
                                                                            SWP.NOSIZE |
                                                                            SWP.NOMOVE);
            }
        }
        #endregion

    }
}

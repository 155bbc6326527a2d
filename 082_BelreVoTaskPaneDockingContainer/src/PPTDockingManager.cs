using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Popout.Model;

namespace BelreVo.TaskPane.DockingContainer
{
    /// <summary>
    /// This is the PPTDockingManager which handles the docking of the sidebard
    /// </summary>
    internal class PPTDockingManager : DockingManager
    {
        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public PPTDockingManager()
        {
            IsSingleDocumentInterface = true;
        }
        #endregion

        protected override void SetDocumentArea()
        {
            // Only the first child window of class "MDIClient" is looked up; if none exists the
            // handle is IntPtr.Zero and is still passed on to the document area.
            var documentAreaHandle = MainWindowHandle.FindWindowEx(IntPtr.Zero, "MDIClient", IntPtr.Zero);

            // The existing document area is re-pointed rather than replaced, so its per-handle
            // visibility states survive a window change.
            if (DocumentAreaDockable != null)
            {
                DocumentAreaDockable.Reset(documentAreaHandle);
            }
            else
            {
                DocumentAreaDockable = new OfficeDocumentArea(this, documentAreaHandle);
            }
        }

        public override bool ShouldBeVisible
        {
            get
            {
                // The panel stays hidden in views that do not support the sidebar, even when the
                // base class would show it.
                return Globals.PowerPointApplication.IsSidebarSupportedView && base.ShouldBeVisible;
            }
        }
        /// <summary>
        /// Called when our dockable window changes its associated window handle
        /// </summary>
        /// <param name="newWindowHandle">The new handle for the container</param>
        public override void ReparentContainerToCurrentWindow(IntPtr newWindowHandle)
        {
            // A floating container is hidden before reparenting so it does not stay on screen over
            // the old window.
            if (IsFloating)
            {
                Container.Hide();
            }
            base.ReparentContainerToCurrentWindow(newWindowHandle);
        }
    }
}

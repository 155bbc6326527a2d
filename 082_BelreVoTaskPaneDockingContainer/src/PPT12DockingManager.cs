using System;

namespace BelreVo.TaskPane.DockingContainer
{
    /// <summary>
    /// This is the DockingManager for PowerPoint 2007 which is currently the only dock manager
    /// that doesn't use the OfficeDocumentArea class.  This is because when an embedded or popup
    /// powerpoint gets focus or loses focus, it clears the visibility flags of all hidden windows.
    /// </summary>
    internal sealed class PPT12DockingManager : PPTDockingManager
    {
        /// <summary>
        /// Called when our dockable window changes its associated window handle
        /// </summary>
        /// <param name="newWindowHandle">The new handle for the container</param>
        public override void ReparentContainerToCurrentWindow(IntPtr newWindowHandle)
        {
            // The base reparenting is skipped entirely; the container is only repositioned against
            // the existing document area.
            PositionContainer();
        }

        #region Constructors 
        /// <summary>
        /// Constructor
        /// </summary>
        public PPT12DockingManager()
        {
        }
        #endregion


    }
}

using System;
using BelreVo.TaskPane.Popout;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.DockingContainer
{
    /// <summary>
    /// Extends our IDcoumentArea interface to add more stuff for docking
    /// </summary>
    public interface IDockingDocumentArea : IDocumentArea, IDisposable
    {
        /// <summary>
        /// Allows whatever class is using this to let position changes be
        /// listened for or not
        /// </summary>
        bool ListenForPosChange { get; set; }

        /// <summary>
        /// Convenience property used to get the docking manager which owns this document
        /// </summary>
        DockingManager DockMngr { get; }

        /// <summary>
        /// Convenience method for moving this document area
        /// </summary>
        /// <param name="x">New x coord</param>
        /// <param name="y">New y coord</param>
        /// <param name="nWidth">New width</param>
        /// <param name="nHeight">New height</param>
        /// <param name="bRepaint">Should we repain</param>
        void Move(int x, int y, int nWidth, int nHeight, bool bRepaint);

        /// <summary>
        /// Visibility changed event which runs from the visibility monitor
        /// </summary>
        void VisibilityChange();
    }
}

using System;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Popout.Model;

namespace BelreVo.TaskPane.DockingContainer
{
    /// <summary>
    /// This docking manager subclasses DockingManager to provide the ability to dock
    /// our container to the right or left hand side of a Word document.
    /// </summary>
    internal sealed class WordDockingManager : DockingManager
    {
        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public WordDockingManager()
        {
            IsSingleDocumentInterface = true;
        }
        #endregion

        protected override void SetDocumentArea()
        {
            // The Word document area is first looked for as a "_WwF" child of the main window.
            var documentAreaHandle = MainWindowHandle.FindWindowEx(IntPtr.Zero, "_WwF", IntPtr.Zero);

            // No "_WwF" child means the document is embedded, where the area is found as "_WwB"
            // instead.
            if (documentAreaHandle == IntPtr.Zero)
            {
				// embedded Word
                documentAreaHandle = MainWindowHandle.FindWindowEx(IntPtr.Zero, "_WwB", IntPtr.Zero);
            }

            if (DocumentAreaDockable != null)
            {
                // Reset keeps the visibility states recorded for handles seen before.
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
                // Hidden in Word views that do not support the sidebar, regardless of the base
                // visibility.
                return Globals.WordApplication.IsSidebarSupportedView && base.ShouldBeVisible;
            }
        }
    }
}

/*
 * Suspends the context manager and records PowerPoint's active pane and selection while a linked
 * shape or linked slide is being worked on, then puts both back on Dispose. Callers get an
 * instance from GenerateDisableSelectionContext and hold it in a using block; that method returns
 * null for other object types. The private constructor saves the previous suspension flag before
 * setting it, and GetRestorer picks a restorer from the object type. Dispose restores the
 * selection first and the suspension flag second.
 */
using System;
using BelreVo.Utilities.Office;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class DisableLinkedObjectSelectionContext : IDisposable
    {
        private readonly bool _originalContextManagerSuspensionState;

        private readonly LinkedObjectRestorer _objectRestorer;

        private DisableLinkedObjectSelectionContext(IActiveObjectSelection activeObject)
        {
            DocumentWindow activeWindow = Globals.PowerPointApplication.ActiveWindow;
            // With no active window, no restorer is created and the constructor leaves the context
            // manager's suspension flag untouched.
            if (activeWindow == null)
            {
                TPLogger.Info("No ActiveWindow found for presentation.");
                return;
            }

            // The earlier value is saved rather than assumed, so a nested context hands back
            // whatever state it found.
            _originalContextManagerSuspensionState = Globals.ContextManager.IsSuspended;
            Globals.ContextManager.IsSuspended = true;

            _objectRestorer = GetRestorer(activeObject, activeWindow);
        }

        private static LinkedObjectRestorer GetRestorer(IActiveObjectSelection activeObject,
            DocumentWindow activeWindow)
        {
            LinkedObjectRestorer restorer = null;
            Selection originalSelection = activeWindow.Selection;
            Pane originalPane = activeWindow.ActivePane;

            if (activeObject.Type == ActiveObjectSelectionType.PowerPointLinkedItem)
            {
                restorer = new LinkedShapeRestorer(originalPane, activeObject, originalSelection);
            }
            else if (activeObject.Type == ActiveObjectSelectionType.PowerPointLinkedSlide)
            {
                restorer = new LinkedSlideRestorer(originalPane, activeObject, originalSelection);
            }
            return restorer;
        }

        public static bool IsComEquivalent(object com, object otherCom)
        {
            try
            {
                if (!(System.Runtime.InteropServices.Marshal.IsComObject(com)
                      && System.Runtime.InteropServices.Marshal.IsComObject(otherCom)))
                    return com.Equals(otherCom); //redundant for casting in non-com case

                // Two runtime wrappers of one COM object yield the same IUnknown pointer, so
                // comparing pointers tests identity; each GetIUnknownForObject call adds a
                // reference, which the two Release calls below give back.
                var comIUnknownPtr = System.Runtime.InteropServices.Marshal.GetIUnknownForObject(com);
                var otherComIUnknownPtr = System.Runtime.InteropServices.Marshal.GetIUnknownForObject(otherCom);

                bool result = comIUnknownPtr == otherComIUnknownPtr;
                System.Runtime.InteropServices.Marshal.Release(comIUnknownPtr);
                System.Runtime.InteropServices.Marshal.Release(otherComIUnknownPtr);
                return result;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return false;
            }
        }

        public static DisableLinkedObjectSelectionContext GenerateDisableSelectionContext(IActiveObjectSelection activeObject)
        {
            var type = activeObject.Type;
            // Returning null for other types lets callers write a using block unconditionally,
            // because a using statement skips disposal of a null resource.
            if (type != ActiveObjectSelectionType.PowerPointLinkedItem
                && type != ActiveObjectSelectionType.PowerPointLinkedSlide)
            {
                return null;
            }

            return new DisableLinkedObjectSelectionContext(activeObject);
        }

        public void Dispose()
        {
            // Each step has its own try, so a failed restore still lets the suspension flag be
            // reset.
            try
            {
                _objectRestorer?.Restore();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
            try
            {
                Globals.ContextManager.IsSuspended = _originalContextManagerSuspensionState;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
    }
}

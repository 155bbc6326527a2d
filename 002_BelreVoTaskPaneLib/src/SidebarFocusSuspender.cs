/*
 * Used as a scope. The constructor records PaneManager's suspension flag and focus and turns
 * suspension on. Dispose gives focus back if the pane had it, then restores the recorded flag, so
 * nested scopes leave the outer setting in place.
 */
using System;

namespace BelreVo.TaskPane.Lib
{
	public class SidebarFocusSuspender : IDisposable
    {
        private readonly bool _previousState;
        private readonly bool _restoreFocus;

        public SidebarFocusSuspender()
        {
            _previousState = Globals.PaneManager.IsActivateDeactivateSuspended;
            _restoreFocus = Globals.PaneManager.HasFocus;
            Globals.PaneManager.IsActivateDeactivateSuspended = true;
        }

        public void Dispose()
        {
            if (_restoreFocus)
            {
                Globals.PaneManager.TakeFocus();

                Globals.PaneManager.TakeFocus();
            }
            Globals.PaneManager.IsActivateDeactivateSuspended = _previousState;
        }
    }
}

using System;

namespace EvtaTra.UIControls
{
    /// <summary>
    /// A modal shown over an Office application that can run actions in the host context.
    /// </summary>
    public interface ISdiModal
    {
        // The win32 hwnd handle for the underlying Office application.  Used to set this object's WindowStartupLocation property
        IntPtr HWnd { get; }

        // allows us to run function calls asynchonously within the host (sdi) context, which can be useful when we need to e.g. .ShowDialog on this
        // modal from a different thread to make sure the modal is created without cross-threading collisions
        void RunAsyncInHostContext(Action action);

        // returns true if the ISdiModal is currently being displayed to the user
        bool IsDisplayed();
    }
}

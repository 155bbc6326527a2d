using System;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Represents the actions of the task pane system, including showing/hiding it and sizing it.
    /// </summary>
    public interface IPaneManager
    {
        /// <summary>
        /// Visible is read-write while HasFocus is read-only; focus moves through GiveFocus and
        /// TakeFocus.
        /// </summary>
        bool Visible { set; get; }

        bool HasFocus { get; }

        void GiveFocus();

        void TakeFocus();

        void Enable();

        void Disable();

        void AddPane(HostableControl pane);

        void ShowSidebarSettings();

        void EnsureLoadedAndVisible();

        void ProcessActionID(string actionID);

        event EventHandler<UnhandledActionIDEventArgs> ReceivedUnhandledActionID;

        event EventHandler<SettingDialogVisibilityArgs> SettingsDialogVisibilityEvent;

        bool IsActivateDeactivateSuspended { get; set; }
        /// <summary>
        /// Lets callers check before using a disposed pane.
        /// </summary>
        bool IsDisposed { get; }
    }
}

namespace BelreVo.Chronos.Services.Sync
{
    /// <summary>
    /// How visibly the sync service reports itself, from silent to a progress bar.
    /// </summary>
    public enum SyncServiceDisplayMode
    {
        Stealth,
        NotificationIcon,
        NotificationIconWithBalloon,
        ProgressBar,
        // The name the COI handler (001) gives the progress bar, a meter that blocks nothing.
        Modeless = ProgressBar,
        // The Outlook pane's (019) name: the sidebar's page shows the progress, so no icon.
        SIDEBAR = Stealth
    }
}

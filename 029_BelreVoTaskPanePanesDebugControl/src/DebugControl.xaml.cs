using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Debug
{
    /// <summary>
    /// The developer console pane: engineering utilities, the session's usage log and the fuel
    /// service log.
    /// </summary>
    public partial class DebugControl : HostableControl
    {
        public DebugControl()
        {
            InitializeComponent();
        }

        public override string ID => Globals.Constants.TabIdDebug;

        public override string DisplayName => Globals.Constants.TabDisplayNameDebug;

        /// <summary>
        /// The usage log is read again each time the pane is activated.
        /// </summary>
        public override void OnPaneActiveChanged()
        {
            base.OnPaneActiveChanged();
            if (PaneActive)
            {
                UsageLog.Refresh();
            }
        }
    }
}

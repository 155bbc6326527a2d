using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Wraps a hostable control
    /// </summary>
    public class HostableControlWrapper : HostableControl
    {
        /// <summary>
        /// All identity values come from the pane info given at construction; none are stored
        /// separately.
        /// </summary>
        private readonly PaneFactory.PaneClassInfo _paneInfo;

        /// <summary>
        /// Initializes a new instance of the HostableControlWrapper class
        /// </summary>
        /// <param name="paneInfo">Pane information</param>
        public HostableControlWrapper(PaneFactory.PaneClassInfo paneInfo)
        {
            _paneInfo = paneInfo;
        }

        /// <summary>
        /// Gets the associated pane type for the pane
        /// </summary>
        public PaneFactory.PaneType PaneType => _paneInfo.PType;

        /// <summary>
        /// Gets the identifier of the pane
        /// </summary>
        public override string ID
        {
            get
            {
                // The ID is read from the pane info on every access, so it follows any change
                // there.
                return _paneInfo.Id;
            }
        }

        /// <summary>
        /// Gets the display name for the pane
        /// </summary>
        public override string DisplayName
        {
            get
            {
                // Display name is likewise read live from the pane info.
                return _paneInfo.DisplayName;
            }
        }
        
        /// <summary>
        /// Disposes the pane control wrapper's resources
        /// </summary>
        /// <param name="disposing">Whether is disposing</param>
        protected override void Dispose(bool disposing)
        {
        }
    }
}

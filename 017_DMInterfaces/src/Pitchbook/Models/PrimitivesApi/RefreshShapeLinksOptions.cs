namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    /// <summary>
    /// Settable options bag; a new instance has Silent false, so notifications are shown by
    /// default.
    /// </summary>
    public class RefreshShapeLinksOptions
    {
        /// <summary>
        /// Will indicate whether notification should notify once the refresh shape link succeeds. If false 
        /// notification will be shown notifying the user that the shape have been updated. Default value is false.
        /// </summary>
        public bool Silent { get; set; }
    }
}

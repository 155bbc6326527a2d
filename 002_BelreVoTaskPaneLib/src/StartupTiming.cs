namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// The sidebar's start in this Office application.
    /// </summary>
    public static class StartupTiming
    {
        /// <summary>
        /// Seconds the COI component took to start the sidebar.
        /// </summary>
        public static float LoadTime { get; set; }
    }
}

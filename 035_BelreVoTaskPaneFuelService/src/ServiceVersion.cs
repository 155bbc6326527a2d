namespace BelreVo.TaskPane.FuelService
{
    /// <summary>
    /// Versions of the request layouts that the service reads (ServiceArgsBase.Version).
    /// </summary>
    public static class ServiceVersion
    {
        /// <summary>
        /// The task pane's formula, insert and validation requests.
        /// </summary>
        public const int TaskPaneService = 2;
    }
}

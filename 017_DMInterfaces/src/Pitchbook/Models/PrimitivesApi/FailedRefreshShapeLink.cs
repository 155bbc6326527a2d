namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    /// <summary>
    /// One entry per shape that failed to refresh; ShapeRef, ErrorMessage and ErrorCode may each be
    /// null, since nothing here sets them.
    /// </summary>
    public class FailedRefreshShapeLink
    {
        /// <summary>
        /// Gets or sets shape that failed to refresh.
        /// </summary>
        public ShapeRef ShapeRef { get; set; }

        /// <summary>
        /// Gets or sets error message thrown when shape refresh fails.
        /// </summary>
        public string ErrorMessage { get; set; }

        /// <summary>
        /// Gets or sets error code associated when shape refresh fails.
        /// </summary>
        public string ErrorCode { get; set; }
    }
}

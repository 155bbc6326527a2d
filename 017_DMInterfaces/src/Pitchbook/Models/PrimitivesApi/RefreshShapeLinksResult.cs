using System.Collections.Generic;

namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    public class RefreshShapeLinksResult
    {
        /// <summary>
        /// Gets a value indicating whether refreshing shape links has error occurred.
        /// </summary>
        public bool Error { get; set; }

        /// <summary>
        /// Gets the list of shape(s) that failed to refresh.
        /// </summary>
        public IReadOnlyCollection<FailedRefreshShapeLink> FailedRefreshes { get; set; }

        /// <summary>
        /// Starts as a success with an empty, non-null failure list, so callers can enumerate
        /// without a null check.
        /// </summary>
        public RefreshShapeLinksResult()
        {
            Error = false;
            FailedRefreshes = new FailedRefreshShapeLink[0];
        }
    }
}

/*
 * Everything a batch run returns: JSON parse flag and reason, overall success flag, ordered
 * per-action results, and maps from request names to real slide IDs and shape locations.
 */
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Finster.Types
{
    public class PerformBatchPPTOperationsResult
    {
        public Dictionary<string, int> MappedSlideIds { get; } = new Dictionary<string, int>();
        public Dictionary<string, ShapeLocation> MappedShapeIds { get; } = new Dictionary<string, ShapeLocation>();

        public PerformBatchPPTOperationsResult()
        {
            OperationResults = new List<OperationResult>();
        }

        public bool IsJsonParsed { get; set; }
        public string JsonReason { get; set; }

        public bool IsEntireOperationSuccessful { get; set; }

        public List<OperationResult> OperationResults { get; }
    }
}

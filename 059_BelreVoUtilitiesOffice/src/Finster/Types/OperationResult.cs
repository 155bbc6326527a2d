/*
 * Outcome of a single slide or shape action: slide and shape references, action name, status and
 * failure reason.
 */
namespace BelreVo.Utilities.Office.Finster.Types
{
    public class OperationResult
    {
        public string ShapeId { get; set; }
        public string SlideId { get; set; }
        public string Action { get; set; }
        public OperationStatus Status { get; set; }
        public string FailureReason { get; set; }
    }
}

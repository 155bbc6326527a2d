/*
 * Orders operations: RunFirst, which is 0, comes before RunLast, which is 1.
 */
namespace BelreVo.Utilities.Office.Finster.Types
{
    internal enum OperationPriority
    {
        RunFirst = 0,
        RunLast = 1
    }
}

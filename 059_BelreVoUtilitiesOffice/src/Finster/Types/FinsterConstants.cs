/*
 * Holds the operation name used for the top-level catch-all operation.
 */
namespace BelreVo.Utilities.Office.Finster.Types
{
    internal static class FinsterConstants
    {
        public const string CatchAllOperation = "TopLevelCatchAll";
    }
}

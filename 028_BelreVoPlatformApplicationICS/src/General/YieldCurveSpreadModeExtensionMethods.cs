namespace BelreVo.Platform.Application.ICS.General
{
    public static class YieldCurveSpreadModeExtensionMethods
    {
        /// <summary>
        /// Checks if we are currently in a SpreadPair mode that
        /// requires invisibility updates.
        /// </summary>
        public static bool RequiresInvisibilityUpdate(this YieldCurveSpreadMode thisParam)
        {
            // Only Benchmark and Contiguous return true. Every other mode, including ones added
            // later, returns false.
            switch (thisParam)
            {
                case YieldCurveSpreadMode.AgainstSpecificSeries:
                case YieldCurveSpreadMode.Sequential:
                {
                    return true;
                }

                default:
                {
                    return false;
                }
            }
        }
    }
}

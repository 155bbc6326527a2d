namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Names of the chart variables that the FQL formulas of the chart refer to.
    /// </summary>
    public static class VarManager
    {
        public const string VarINDEX_DATE = "varINDEX_DATE";
    }
}

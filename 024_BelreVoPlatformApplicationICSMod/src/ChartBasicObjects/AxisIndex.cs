namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects
{
    /// <summary>
    /// Values of a series' OnYAxis attribute: "Y" is the first Y axis, as "Y1" is.
    /// </summary>
    internal static class AxisIndex
    {
        public const string Y = "Y";
        public const string Y1 = "Y1";
        public const string Y2 = "Y2";
        public const string Y3 = "Y3";
        public const string Y4 = "Y4";
    }
}

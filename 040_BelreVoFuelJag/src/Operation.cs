namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// The mode the chart editor is launched in
    /// </summary>
    public enum Operation
    {
        /// <summary>
        /// These values are switched on in LaunchJag. Any other value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        Insert = 0,
        Edit = 1,
        StylesetManager = 2,
    }
}

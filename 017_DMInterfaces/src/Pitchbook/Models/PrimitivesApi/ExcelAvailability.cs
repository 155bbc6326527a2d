namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    /// <summary>
    /// Possible Excel process availability states.
    /// </summary>
    public enum ExcelAvailability
    {
        /// <summary>
        /// Explicit values make Unavailable the default (0), so an uninitialised value reads as not
        /// available.
        /// </summary>
        Available = 1,
        Unavailable = 0
    }
}

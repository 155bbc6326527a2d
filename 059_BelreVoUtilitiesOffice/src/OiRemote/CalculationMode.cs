namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Calculation mode of the spreadsheet application.
    /// </summary>
    public enum CalculationMode
    {
        /// <summary>
        /// Automatic recalculates on every change; Manual waits for an explicit recalculation
        /// request.
        /// </summary>
        Automatic,
        AutomaticExceptTables,
        Manual
    }
}

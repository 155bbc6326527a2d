namespace BelreVo.Utilities.Office.Finster.Interfaces
{
    /// <summary>
    /// A JSON object whose properties name the operations to run on it (see OperationsMap).
    /// </summary>
    internal interface IFinsterOperationContainer
    {
    }
}

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options to remove a named object in excel
    /// </summary>
    public class RemoveNamedObjectOptions : NamedObjectOptionsBase
    {
    }
}

// Stands in for Office (Excel): the enumerations that the model and the parts' copies name.
namespace Microsoft.Office.Interop.Excel
{
    public enum XlReferenceStyle
    {
        xlA1 = 1,
        xlR1C1 = -4150
    }

    /// <summary>
    /// Named by the parts' copy of Borders; its members come as callers need them.
    /// </summary>
    public enum XlBordersIndex
    {
    }
}

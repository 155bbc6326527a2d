namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars
{
    /// <summary>
    /// The toolbar's export to Excel choices: the chart's codes, its raw data or its FQL codes, on a
    /// single worksheet or on one worksheet a series (TopToolbarStringResources).
    /// </summary>
    public enum ExportToExcel
    {
        FdsCodesSingle,
        FdsCodesSeparate,
        RawDataSingle,
        RawDataSeparate,
        FqlCodes
    }
}

namespace BelreVo.Platform.Application.ICS.Application.FileSelectionWidget
{
    /// <summary>
    /// Values of the BatchExportShowXMLOption environment setting: On offers XML among the batch
    /// export formats.
    /// </summary>
    internal static class BatchExportShowXMLOptionType
    {
        public const int Off = 0;
        public const int On = 1;
    }
}

namespace SDMUtilities.Models
{
    /// <summary>
    /// The local files the source document manager opens (PDF and HTML), by extension: the open
    /// dialog's filter is built from these names.
    /// </summary>
    public enum SupportedFileExtensions
    {
        Pdf,
        Html,
        Htm
    }
}

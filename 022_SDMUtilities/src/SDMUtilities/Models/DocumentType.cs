namespace SDMUtilities.Models
{
    /// <summary>
    /// The kind of a source document: HTML or PDF; Unknown when its URL or content type does not
    /// tell, Unspecified when none was given.
    /// </summary>
    public enum DocumentType
    {
        Unknown,
        Unspecified,
        Html,
        Pdf,
        PDF = Pdf
    }
}

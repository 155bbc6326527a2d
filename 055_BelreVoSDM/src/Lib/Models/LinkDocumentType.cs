namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// The kind of document a viewer shows, as it reports a document change.
    /// </summary>
    public enum LinkDocumentType
    {
        Unknown,
        Html,
        Pdf
    }
}

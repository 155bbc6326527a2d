namespace BelreVo.OfficeExtractor.PowerPoint.Core
{
    /// <summary>
    /// Error codes for presentation extraction operations
    /// </summary>
    public static class PresentationExtractionErrorCodes
    {
    /// <summary>
    /// The Presentation extraction failed because an active Presentation was missing
    /// </summary>
    public const string MissingActivePresentation = "MissingActivePresentation";

    /// <summary>
    /// An error has occurred while extracting a Presentation
    /// </summary>
    public const string UnknownError = "UnknownError";
  }
}

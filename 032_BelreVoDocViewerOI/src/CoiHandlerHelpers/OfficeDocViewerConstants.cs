namespace BelreVo.DocViewerOI.CoiHandlerHelpers
{
    /// <summary>
    /// Defines Office Doc Viewer constants
    /// </summary>
    class OfficeDocViewerConstants
    {
        /// <summary>
        /// Definies the "Paste Doc Viewer Source Link" action
        /// </summary>
        public const string PasteDocViewerSourceLinkActionID = "DocViewerOI.PasteDocViewerSourceLink";
    }
}

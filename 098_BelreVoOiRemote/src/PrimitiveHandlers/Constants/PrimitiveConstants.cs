namespace BelreVo.OiRemote.PrimitiveHandlers.Constants
{
    /// <summary>
    /// Namespace names that web apps use to call primitives. The values are part of the JavaScript
    /// contract, so changing one breaks callers. The ".experimental" and "sidebar." names are
    /// sub-namespaces joined with dots.
    /// </summary>
    public static class PrimitiveConstants
    {
        /// <summary>
        /// The primitive namespace for narrowing down the scope of the limited primitives in the context of
        /// presentation apps (PowerPoint).
        /// </summary>
        public const string PresentationNamespace = "presentation";

        /// <summary>
        /// The primitive namespace for narrowing down the scope of the experimental primitives in the context of
        /// presentation apps (PowerPoint).
        /// </summary>
        public const string PresentationExperimentalNamespace = "presentation.experimental";

        /// <summary>
        /// The primitive namespace for narrowing down the scope of the limited primitives in the context of
        /// spreadsheet apps (Excel).
        /// </summary>
        public const string SpreadsheetNamespace = "spreadsheet";

        /// <summary>
        /// The primitive namespace for narrowing down the scope of the experimental primitives in the context of
        /// spreadsheet apps (Excel).
        /// </summary>
        public const string SpreadsheetExperimentalNamespace = "spreadsheet.experimental";

        /// <summary>
        /// The primitive namespace for primitives in the context of dialogs (for both presentation and spreadsheet apps).
        /// </summary>
        public const string DialogNamespace = "dialog";

        /// <summary>
        /// The "invisible" primitive namespace that does not express any meaningful context information, so that it can
        /// be used with just executing HandleAsync application contracts, so it can work seamlessly on different
        /// Office apps and whether executing in the sidebar or in a dialog.
        /// </summary>
        public const string ContextNamespace = "context";

        /// <summary>
        /// The primitives for reading, writing and browsing the local user's file system.
        /// </summary>
        public const string UserFileSystemNamespace = "userFileSystem";

        /// <summary>
        /// The primitive namespace for primitives supporting Finster's Array-in-Chat and OIM integration
        /// </summary>
        public const string FinsterExperimentalNamespace = "finster.experimental";

        /// <summary>
        /// The primitive namespace for primitives supporting sidebar controls such as expanding or restoring.
        /// </summary>
        public const string SidebarExperimentalNamespace = "sidebar.experimental";

        /// <summary>
        /// The primitive namespace for primitives supporting sidebar selection-based events
        /// </summary>
        public const string SidebarSelectionChangedNamespace = "sidebar.onSelectionChanged";

        /// <summary>
        /// The namespace for primitives handling charting (e.g. retrieval of images) in Excel.
        /// </summary>
        public const string SpreadsheetChartingNamespace = "spreadsheet.charting";

        /// <summary>
        /// The namespace for primitives handling charting (e.g. retrieval of images) in PowerPoint.
        /// </summary>
        public const string PresentationChartingNamespace = "presentation.charting";

        /// <summary>
        /// The common namespace for primitives handling charting (e.g. retrieval of images).
        /// </summary>
        public const string ChartingNamespace = "charting";
    }
}

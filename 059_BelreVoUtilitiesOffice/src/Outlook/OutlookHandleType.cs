namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Outlook object handle types.
    /// </summary>
    public enum OutlookHandleType
    {
        Invalid = 0,

        /// <summary>
        /// Explorer handles come first, then inspector handles, then the others; inserting a member
        /// renumbers every one after it.
        /// </summary>
        ExplorerWindow,
        ExplorerWordEditor,
        ExplorerSelectionPane,
        ExplorerReadingPane,
        ExplorerFolderBar,
        ExplorerFolderBar2007,
        ExplorerAwesomeBar,

        InspectorWindow,
        InspectorWordEditor,
        InspectorPrincipalActionButton,

        AttachmentPreview,
        FloatingMsoCommandBar,

        // The names Chronos (063) gives the main windows.
        OutlookHandleTypeExplorer = ExplorerWindow,
        OutlookHandleTypeInspector = InspectorWindow,
        // The names the sidebar (002, 019) gives them.
        Explorer = ExplorerWindow,
        Inspector = InspectorWindow,
        // The names the Outlook pane (019) gives them: a mail's window in the explorer or its
        // own (message) window, Word's editor in either, the Outlook window holding an editor.
        EMAIL_WINDOW_TYPE = ExplorerWindow,
        MESSAGE_WINDOW_TYPE = InspectorWindow,
        WordExplorer = ExplorerWordEditor,
        WordInspector = InspectorWordEditor,
        Outlook = InspectorWindow,
    }
}

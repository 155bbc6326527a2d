namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// This represents the cross Office-app types of selected items we currently support for version tracking
    /// </summary>
    public enum ActiveObjectSelectionType
    {
        /// <summary>
        /// None is 0, so an unset value means no selection.
        /// </summary>
        None = 0,
        PptActiveField,
        PptActiveGraph,
        LinkedItem,
        LinkedSlide,
        WordActiveField,
        WordActiveGraph,
        // The names the sidebar's PowerPoint pane reads them by.
        Field = PptActiveField,
        ActiveGraph = PptActiveGraph,
        PowerPointLinkedItem = LinkedItem,
        PowerPointLinkedSlide = LinkedSlide
    }
}

namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Represents different clicked objects on Office documents that we support.
    /// </summary>
    public enum OfficeSelectionType
    {
        /// <summary>
        /// NoSelection is 0, so a default value means no selection.
        /// </summary>
        NoSelection = 0,
        Cell,
        OleObject,
        Shape,
        Chart,
        Range,
        Mail,
        WordRange,
        WordShapeRange,
        // In Word, a selected active field (like an fdsprices Dynamic Formula) is detected as an OleObject, even though
        // we can't actually perform standard OleObject actions on it (like Preview, Edit, Change Type)
        ActiveField,
        PowerPointShapeRange,
        PowerPointSlideRange,
        PowerPointTextRange,
        PowerPointOther,
        ActiveGraph,
        LinkedItem,
        LinkedSlide,
        Appointment,
        Other,
        // The names the sidebar reads them by.
        None = NoSelection,
        SlideRange = PowerPointSlideRange,
        OtherView = PowerPointOther,
        ActiveObject = ActiveField,
        ActiveObjectSelection = ActiveField,
        PowerPointActiveGraph = ActiveGraph,
        PowerPointLinkedItem = LinkedItem,
        PowerPointLinkedSlide = LinkedSlide,
        // Where the focus is outside the document: no selection of the document is available.
        NaSelection = Other + 1,
        StatusBar,
        Ribbon,
        ContextMenu
    }
}

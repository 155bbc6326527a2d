namespace BelreVo.TaskPane.Lib
{
    public enum ContextSelectionType
    {
        /// <summary>
        /// Uninitialized is 0, the default value, distinct from None.
        /// </summary>
        Uninitialized,
        NotInitialized = Uninitialized,
        None,
        ActiveGraph,
        AuditFormula,
        LinkedItem,
        LinkedSlide,
        Other,
        PptOtherView,
        Unknown
    }
}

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
        Unknown,
        // The names the panes read, of selections this version's context managers do not tell
        // apart (a company symbol or data item, an SDM link, a Word chart without data, an Office
        // object, a new query table, no query, no comment object).
        CompanySymbol,
        DataItem,
        SDMLink,
        WORD_NON_FDS_CHART,
        OFFICE_OBJECT,
        NEWQUERYTABLE,
        NO_QUERY_FOUND,
        NO_COMMENT_OBJECT,
        // The panes' names of contexts the context managers set: a formula with detail (in
        // PowerPoint, an active field), and a cell selection that shows none.
        Formula = AuditFormula,
        PowerPointActiveField = AuditFormula,
        CELLSELECTION = Unknown
    }
}

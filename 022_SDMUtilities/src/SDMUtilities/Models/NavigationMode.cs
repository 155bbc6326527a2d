namespace SDMUtilities.Models
{
    /// <summary>
    /// The source document manager's navigation modes. The first six follow the browser helper's
    /// numbering (013's dmNavigationMode: none, table, row, cell, text, column), which the HTML
    /// document casts to this type; the names that the several document kinds use for the same mode
    /// share its value.
    /// </summary>
    public enum NavigationMode
    {
        None = 0,
        Tables = 1,
        Table = Tables,
        TableMode = Tables,
        TableSelect = Tables,
        Rows = 2,
        Cells = 3,
        Text = 4,
        FreeSelect = Text,
        FreeSelectMode = Text,
        FreeTextMode = Text,
        Columns = 5,
        BlockMode = 6,
        QuoteMode = 7,
        ViewOnly = 8,
        Automatic = 9,
        SourceDocument = 10
    }

    /// <summary>The level of a message in the manager's information bar.</summary>
    public enum SdmInfoBarType
    {
        Info,
        Warning,
        Error,
        End
    }

    /// <summary>Where a link navigation came from.</summary>
    public enum NavigationSourceType
    {
        UnKnown = 0
    }
}

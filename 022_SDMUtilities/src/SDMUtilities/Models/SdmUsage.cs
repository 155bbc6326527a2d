/*
 * Declares three enums with implicit values numbered from 0 in declaration order: the usage
 * events, the names of the properties an event carries, and the sources of a user action. Each
 * enum's zero member is its default, so a field left unset holds InvalidEvent, CallingAppId or
 * DoNotLog.
 */
namespace SDMUtilities.Models
{
    /// <summary>
    /// The source document manager's usage events; each is logged by its name (UsageLogger).
    /// InvalidEvent stands for none.
    /// </summary>
    public enum SdmUsageEvent
    {
        /// <summary>
        /// Value 0, so default(SdmUsageEvent) and any unassigned event field land here.
        /// </summary>
        InvalidEvent,
        /// <summary>
        /// From here to the end the members run in ordinal, case-sensitive name order (CML_ sorts
        /// before Click because 'M' precedes 'l'). Each number therefore depends on the names
        /// before it, and inserting a member renumbers every member after it.
        /// </summary>
        AddExportAttempt,
        AdjustedFormula,
        CML_Copy,
        CML_CopyLink,
        CML_OpenLinkInNewTab,
        CML_OpenLinkInNewwindow,
        CML_Paste,
        CML_ViewSource,
        ClickBackNavigationSingle,
        ClickCloseTab,
        ClickFavoriteHideUnhideButton,
        ClickFavoriteMenu,
        ClickHome,
        ClickLeftSidebar,
        ClickNavigateBack,
        ClickNavigateForward,
        ClickOpenMenuBookmarkInNewTab,
        ClickOpenMenuBookmarkInNewWindow,
        ClickQuickActions,
        ClickSettings,
        CommandPdfFreeSelect,
        CommandSourceScreenFullExtend,
        CopyFavoriteEntry,
        CutFavoriteDirectory,
        CutFavoriteEntry,
        DefaultSearchCriteria,
        EnterFreeSelectMode,
        EnterTableMode,
        EnterViewOnlyMode,
        FavoriteAdded,
        FavoritesDirectoryDelete,
        FavoritesDirectoryEdit,
        FavoritesDirectoryOpenInNewTab,
        FavoritesDirectoryOpenInNewWindow,
        FavoritesEntryDelete,
        FavoritesEntryEdit,
        FavoritesEntryOpenInNewTab,
        FavoritesEntryOpenInNewWindow,
        HideSearchSection,
        HomePageLaunchFilingsViewer,
        HomePageLaunchIRViewer,
        HomePageOpenLocalDocument,
        HomePageOpenRemoteDocument,
        HotkeyBookmark,
        HotkeyBrowseFile,
        HotkeyHelp,
        HotkeyNewTab,
        HotkeyNewWindow,
        HotkeyPrint,
        HotkeyRefresh,
        HotkeySaveAs,
        HotkeyTabLeft,
        HotkeyTabRight,
        HotkeyToggleFocus,
        HtmlCopy,
        HtmlDocumentDrivenByDoubleClick,
        HtmlDocumentDrivenByEnterKey,
        HtmlPaste,
        HtmlViewSource,
        KeyboardTableNavigation,
        NextTable,
        OpenFormulaBuilder,
        Paste,
        PasteExportAttempt,
        PdfTableSent,
        Performance,
        PreviousTable,
        ReplaceExportAttempt,
        SaveLinkedItemToExcel,
        SdmProcessCreated,
        SearchTableWithKeywords,
        SendSourceUsingDoubleClickEvent,
        SendSourceUsingEnterKey,
        SendToExcel,
        SettingsCanceled,
        SettingsChanged,
        ShowSearchSection,
        SidePanelAddNewFolder,
        TableSearch,
        TableSearchNext,
        TableSearchPrevious,
        ToggleTableKeywords,
        UrlBarDropdownExpanded,
        UrlBarFocused,
        UrlRequest,
        /// <summary>
        /// The last member: its value is the count of members before it, 86.
        /// </summary>
        UseOtherCultureInfo,
    }

    /// <summary>
    /// Names of the properties a usage event carries.
    /// </summary>
    public enum SdmUsagePropertyKey
    {
        /// <summary>
        /// Values run 0, 1, 2 in this order, so reordering these changes the numbers any stored key
        /// carries.
        /// </summary>
        CallingAppId,
        PerformanceEntryId,
        PerformanceEntryTimeElapsed
    }

    /// <summary>
    /// Where a user action came from, logged as the event's Source; DoNotLog logs nothing.
    /// </summary>
    public enum SdmUsageSource
    {
        /// <summary>
        /// Value 0, so a source that is never set defaults to logging nothing.
        /// </summary>
        DoNotLog,
        General,
        Html,
        Keyboard,
        ProgramAreaContextMenu,
        TextContextMenu,
        UserSource
    }
}

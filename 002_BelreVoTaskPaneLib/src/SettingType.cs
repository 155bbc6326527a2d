namespace BelreVo.TaskPane.Lib
{
    public enum TopFormulaType
    {
        CustomFormulas,
        BelrevoRecommended
    }

    public enum TypeaheadTypes
    {
        FullFeaturedTypeahead,
        MinimalTypeahead
    }

    public enum ListViewType
    {
        NameDescriptionSyntax,
        SyntaxOnly
    }

    public enum OnStartupType
    {
        Last,
        Blank,
        Custom,
        // The names the Outlook pane (019) gives them: its last or custom command (SYVAREL link).
        None = Blank,
        LastCommand = Last,
        LastSYVARELLink = Last,
        CustomCommand = Custom,
        CustomSYVAREL = Custom
    }

    public enum LanguageType
    {
        /// <summary>
        /// Names stay lowercase, so Enum.ToString and Enum.Parse use them exactly as written.
        /// </summary>
        en,
        ja
    }

    public enum ModeType
    {
        EqFds,
        FQL,
        Screening,
        // The insert pane's names: =FDS in Excel, FQL (the ^ download codes), screening in Excel.
        EqualsFDS = EqFds,
        Excel = EqFds,
        Fql = FQL,
        CaretFDS = FQL,
        ScreeningExcel = Screening
    }

    public enum OnOff
    {
        /// <summary>
        /// On is 0, so default(OnOff) is On, not Off.
        /// </summary>
        On,
        Off
    }

    public enum YesNo
    {
        /// <summary>
        /// Yes is 0, so default(YesNo) is Yes.
        /// </summary>
        Yes,
        No
    }

    public enum ParsingModeType
    {
        /// <summary>
        /// None is 0, the default, meaning neither Manual nor Auto.
        /// </summary>
        None,
        Manual,
        Auto,
        // The names the Outlook pane (019) gives them: no parsing (none permitted, or no pane
        // active), and automatic parsing, which starts at once (transparently).
        Disabled = None,
        NotActive = None,
        Automatic = Auto,
        Transparent = Auto
    }

    public enum PowerPointDataPreviewType
    {
        True,
        NoPreview
    }
}

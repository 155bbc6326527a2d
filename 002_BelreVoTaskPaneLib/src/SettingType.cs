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
        Custom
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
        Auto
    }

    public enum PowerPointDataPreviewType
    {
        True,
        NoPreview
    }
}

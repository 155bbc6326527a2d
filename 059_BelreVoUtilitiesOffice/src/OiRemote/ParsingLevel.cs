namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// How deep a formula is parsed.
    /// </summary>
    public enum ParsingLevel
    {
        /// <summary>
        /// StringOnly reads the formula text alone; WithRangeValues also resolves the referenced
        /// range values.
        /// </summary>
        StringOnly,
        WithRangeValues
    }
}

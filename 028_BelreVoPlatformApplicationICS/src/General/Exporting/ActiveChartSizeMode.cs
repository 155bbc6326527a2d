namespace BelreVo.Platform.Application.ICS.General.Exporting
{
    /// <summary>
    /// Provides the intended size mode for the LaTeX active chart.
    /// </summary>
    public enum ActiveChartSizeMode
    {
        /// <summary>
        /// Captures the current active chart size (matches the way the LaTeX drop down used to work)
        /// </summary>
        CurrentChartSize,
        ///<summary>
        /// Causes the user to be prompted each time they export during a given session to chose a size consistent with the SizeListDialog. 
        /// </summary>
        PromptOnExportForSize,
        /// <summary>
        /// Uses the size specified in ExportingSettingsModel.ActiveChartSizeExplicit to determine the size of the export
        /// </summary>
        ExplicitSize
    }
}

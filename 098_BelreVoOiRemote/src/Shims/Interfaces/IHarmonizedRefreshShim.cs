namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Abstraction of BelreVo.Harmonization.Core.HarmonizationManager wrapper
    /// </summary>
    /// <remarks>
    /// Consider using IOiRemoteMessenger to send diagnostic log messages
    /// to Cross-DM
    /// </remarks>
    public interface IHarmonizedRefreshShim
    {
        /// <summary>
        /// Each method runs a refresh at one scope: workbook, worksheets or selection.
        /// </summary>
        void HarmonizedRefreshWorkbook();

        void HarmonizedRefreshWorksheets();

        void HarmonizedRefreshSelection();
    }
}

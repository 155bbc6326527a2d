using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.Shims.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Interface which handles OiRemote commands to pass Powerpoint slides to DM.
    /// </summary>
    public interface IDMInsertPowerPointSlidesShim
    {
        /// <summary>
        /// Inserts a Group PowerPoint document into the active PowerPoint.
        /// </summary>
        /// <param name="pptxPresentationBase64">
        /// A base64 string representation of a PowerPoint document, file extension .pptx.
        /// </param>
        /// <param name="options">Insert options, such as whether to include specified slide indices</param>
        /// <returns></returns>
        Task InsertPitchbookPowerPointSlidesFromBase64Async(
            string pptxPresentationBase64, InsertPitchbookPowerPointSlidesOptions options = null);

        /// <summary>
        /// Inserts a PowerPoint document into the active PowerPoint.
        /// </summary>
        /// <param name="pptxPresentationBase64">
        /// A base64 string representation of a PowerPoint document, file extension .pptx.
        /// </param>
        /// <param name="options">Insert options, such as whether to include specified slide indices</param>
        /// <param name="targetPresentationFullName">Full name of the target PowerPoint</param>
        /// <returns>The list of information of the slides that were inserted</returns>
        Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64Async(
            string pptxPresentationBase64, InsertSlidesFromBase64PrimitiveOptions options, string targetPresentationFullName);

        /// <summary>
        /// Inserts a PowerPoint document into the active PowerPoint and applies source formatting.
        /// </summary>
        /// <param name="pptxPresentationBase64">
        /// A base64 string representation of a PowerPoint document, file extension .pptx.
        /// </param>
        /// <param name="options">Insert options, such as whether to include specified slide indices</param>
        /// <param name="targetPresentationFullName">Full name of the target PowerPoint</param>
        /// <returns>The list of information of the slides that were inserted</returns>
        Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(
            string pptxPresentationBase64, InsertSlidesFromBase64PrimitiveOptions options, string targetPresentationFullName);

        /// <summary>
        /// Gets selected shapes that are supported by DM package.
        /// </summary>
        /// <returns>The data for the selected shapes.<see cref="IPowerPointShapeInfo"/></returns>
        IEnumerable<IPowerPointShapeInfo> GetSelectedShapes();

        /// <summary>
        /// Gets representation of Powerpoint's Excel integration status.
        /// </summary>
        /// <returns>The processing status of the Excel workbook used by the PowerPoint presentation.</returns>
        ExcelProcessState GetExcelAvailability();
    }
}

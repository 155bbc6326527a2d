using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace DMInterfaces.Pitchbook
{
    /// <summary>
    /// Pitchbook service interface definition
    /// </summary>
    public interface IInsertPitchbookBase64SlidesService
    {
        /// <summary>
        /// Inserts Pitchbook slide from base64 next to a given placeholder.
        /// </summary>
        /// <param name="base64File">base64 string of the Powerpoint file.</param>
        /// <param name="options">Options to specify placeholder, grouping and deleting of the placeholder.</param>
        Task InsertSlidesFromBase64Async(string base64File, Models.InsertPitchbookPowerPointSlidesOptions options);

        /// <summary>
        /// Inserts Pitchbook slide from base64 next to a given placeholder.
        /// </summary>
        /// <param name="base64File">base64 string of the Powerpoint file.</param>
        /// <param name="targetSlideId">ID of the destination slide where we should insert the slides in the PowerPoint Presentation</param>
        /// <param name="targetPresentationFullName">Target PowerPoint presentation where the slides will be inserted.</param>
        /// <returns>Returns collection of slide info inserted into Pitchbook.</returns>
        Task<IReadOnlyCollection<InsertedSlideInfo>> InsertSlidesFromBase64Async(string base64File, string targetSlideId = null, string targetPresentationFullName = null);

        /// <summary>
        /// Inserts the given base64 file to PowerPoint with the source formatting
        /// </summary>
        /// <param name="base64File">base64 string of the Powerpoint file.</param>
        /// <param name="targetSlideId">ID of the destination slide where we should insert the slides in the PowerPoint Presentation</param>
        /// <param name="targetPresentationFullName">Target PowerPoint presentation where the slides will be inserted.</param>
        /// <returns>Returns collection of slide info inserted into Pitchbook.</returns>
        Task<IReadOnlyCollection<InsertedSlideInfo>> InsertSlidesFromBase64WithSourceFormattingAsync(string base64File, string targetSlideId, string targetPresentationFullName);

        /// <summary>
        /// Inserts Pitchbook slide from base64 next to a given placeholder.
        /// </summary>
        /// <param name="base64File">base64 bytes of the Powerpoint file.</param>
        /// <param name="options">Placeholder to detect for positioning where the slides should be inserted. When the placeholer is not set inserted into a new slide.</param>
        Task InsertSlidesFromBase64Async(byte[] base64File, Models.InsertPitchbookPowerPointSlidesOptions options);
    }
}

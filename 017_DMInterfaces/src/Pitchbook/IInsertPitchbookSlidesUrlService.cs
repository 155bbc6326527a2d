using System.Linq;
using System.Threading.Tasks;

namespace DMInterfaces.Pitchbook
{
    /// <summary>
    /// Pitchbook service interface definition
    /// </summary>
    public interface IInsertPitchbookSlidesUrlService
    {
        /// <summary>
        /// Inserts Pitchbook slide from url string next to a given placeholder.
        /// </summary>
        /// <param name="url">Url specifying the slide to insert.</param>
        /// <param name="options">Options parameter to specify placeholder, grouping and deleting of the placeholder.</param>
        Task InsertSlidesFromUrlAsync(string url, Models.InsertPitchbookPowerPointSlidesOptions options);
    }
}

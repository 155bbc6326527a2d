/*
 * Contract that tries to group pitchbook elements in the PowerPoint file at a path, returning
 * success.
 */
namespace BelreVo.Office.Productivity.Core.Interfaces
{
    public interface IPitchbookSlidesHelper
    {
        bool TryGroupPitchbookElements(string pptxFilePath);
    }
}

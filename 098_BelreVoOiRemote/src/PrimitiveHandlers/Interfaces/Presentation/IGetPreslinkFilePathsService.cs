/*
 * Looks up PresLink file paths for an array of shapes in the referenced presentation. Data and
 * errors come back together in one PrimitivesResult.
 */
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    public interface IGetPreslinkFilePathsService
    {
        PrimitivesResult<GetPreslinkFilePathsData, GetPreslinkFilePathsErrorContext> GetPreslinkFilePaths(
            ShapeRef[] shapeRefs,
            PresentationRef presentationRef);
    }
}

/*
 * Fetches PresLink files for a list of shapes in the presentation named by presentationRef. Both
 * the fetched data and the per-item errors, which carry FetchPreslinkFilesErrorContext, come back
 * in a single PrimitivesResult.
 */
using System.Collections.Generic;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    public interface IFetchPreslinkFilesService
    {
        PrimitivesResult<FetchPreslinkFilesData, FetchPreslinkFilesErrorContext> FetchPreslinkFiles(
            IList<ShapeRef> shapeRefs,
            PresentationRef presentationRef,
            FetchPreslinkFilesOptions options);
    }
}

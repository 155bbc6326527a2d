/*
 * Builds a zip string holding one PresLink file, stored under fileName. Problems can be recorded
 * in the error list the caller passes in.
 */
using System.Collections.Generic;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    interface IPresLinkZipBuilder
    {
        string BuildSingleFileZip(
            PresLinkFileContent content,
            string fileName,
            IList<PrimitivesResultError<FetchPreslinkFilesErrorContext>> errors);
    }
}

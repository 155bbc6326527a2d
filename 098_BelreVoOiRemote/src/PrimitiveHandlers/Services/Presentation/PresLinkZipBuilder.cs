/*
 * Wraps one linked file's bytes in a single-entry zip and returns it as Base64, or returns null
 * after adding an error to the caller-owned list. Null bytes and content that fails the
 * Office-format check each add one error with no slide or shape context, and both are also logged
 * as warnings naming the file.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.Utilities.Office;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
    internal class PresLinkZipBuilder : IPresLinkZipBuilder
    {
        public string? BuildSingleFileZip(
            PresLinkFileContent content,
            string fileName,
            IList<PrimitivesResultError<FetchPreslinkFilesErrorContext>> errors)
        {
            // The null check runs first so the Office-format validator is never given null bytes.
            if (content.Bytes is null)
            {
                OfficeLogger.Warn($"Zip entry '{fileName}' has null bytes; skipping.");
                // The error carries no slide or shape IDs because this method receives only the
                // content and the file name.
                errors.Add(MakeError("LinkedFileUnavailable", "The linked file could not be read.", slideId: null, shapeId: null));
                return null;
            }

            if (!OfficeContentValidator.IsValidOfficeContent(content.Bytes))
            {
                OfficeLogger.Warn($"Rejected zip entry '{fileName}': content does not match Office format. Possible unexpected PresLink source.");
                errors.Add(MakeError("LinkedFileInvalidFormat", "The linked file is not a valid Office file.", slideId: null, shapeId: null));
                return null;
            }

            // The given fileName becomes the name of the only entry in the zip.
            var zipBytes = ZipHelper.BuildSingleFileZip(content.Bytes, fileName);
            return Convert.ToBase64String(zipBytes);
        }

        private static PrimitivesResultError<FetchPreslinkFilesErrorContext> MakeError(string code, string hostMessage, string? slideId, string? shapeId)
        {
            return new PrimitivesResultError<FetchPreslinkFilesErrorContext>(
                code,
                hostMessage,
                new FetchPreslinkFilesErrorContext(slideId, shapeId));
        }
    }
}

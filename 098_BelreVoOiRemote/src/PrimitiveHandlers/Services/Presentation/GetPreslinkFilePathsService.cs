/*
 * Collects the file paths of PresLink-linked files for a set of shape references, grouped by slide
 * and then by shape. GetPreslinkFilePaths resolves the presentation and builds a SlideID-to-slide
 * lookup, then CollectFilePathsFromSlides groups the refs by slide and passes each known slide's
 * group to CollectFilePathsFromSlide, which asks the shim for each shape's PresLink contents. Both
 * collectors fill one shared nested dictionary and one shared error list, so a bad slide or shape
 * becomes an error entry while the others still return data. The result carries the data, plus the
 * errors when there are any.
 */
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
    internal class GetPreslinkFilePathsService : IGetPreslinkFilePathsService
    {
        private readonly IPresentationByRefLocator _presentationLocator;
        private readonly IPresLinkFileContentsShim _dmShim;

        public GetPreslinkFilePathsService(
            IPresentationByRefLocator presentationLocator,
            IPresLinkFileContentsShim dmShim)
        {
            _presentationLocator = presentationLocator
                                   ?? throw new ArgumentNullException(nameof(presentationLocator));
            _dmShim = dmShim
                      ?? throw new ArgumentNullException(nameof(dmShim));
        }

        public PrimitivesResult<GetPreslinkFilePathsData, GetPreslinkFilePathsErrorContext> GetPreslinkFilePaths(
            ShapeRef[] shapeRefs,
            PresentationRef presentationRef)
        {
            // A null array yields an empty Slides list plus one InvalidArgument error instead of
            // an exception; an empty array passes this check and produces empty data with no
            // errors.
            if (shapeRefs == null)
            {
                var emptyData = new GetPreslinkFilePathsData { Slides = new List<SlideFilePathEntry>() };
                return new PrimitivesResult<GetPreslinkFilePathsData, GetPreslinkFilePathsErrorContext>(
                    emptyData,
                    new List<PrimitivesResultError<GetPreslinkFilePathsErrorContext>>
                    {
                        MakeError("InvalidArgument", "shapeRefs cannot be null", slideId: null, shapeId: null)
                    });
            }

            var presentation = _presentationLocator.FindByRefOrActive(presentationRef);
            // Keys are slide IDs as decimal strings, so a slide with SlideID 256 is found under
            // "256".
            var slideIdLookup = BuildSlideIdLookup(presentation);
            var (slideShapeFiles, errors) = CollectFilePathsFromSlides(shapeRefs, slideIdLookup, presentation);

            // Only slides that got at least one shape with files appear here, because inner maps
            // are created lazily on a shape's first success.
            var slides = slideShapeFiles.Select(slide => new SlideFilePathEntry
                {
                    SlideId = slide.Key,
                    Shapes = slide.Value.Select(shape => new ShapeFilePathEntry
                        {
                            ShapeId = shape.Key,
                            Files = shape.Value
                        })
                        .ToList()
                })
                .ToList();

            var data = new GetPreslinkFilePathsData { Slides = slides };
            // The overload without errors is used when the list is empty, so a clean run carries
            // no error collection.
            return errors.Count > 0
                ? new PrimitivesResult<GetPreslinkFilePathsData, GetPreslinkFilePathsErrorContext>(data, errors)
                : new PrimitivesResult<GetPreslinkFilePathsData, GetPreslinkFilePathsErrorContext>(data);
        }

        private (Dictionary<string, Dictionary<string, List<PresLinkFilePathEntry>>> slideShapeFiles, List<PrimitivesResultError<GetPreslinkFilePathsErrorContext>> errors) CollectFilePathsFromSlides(
            ShapeRef[] shapeRefs,
            Dictionary<string, Slide> slideIdToSlide,
            Microsoft.Office.Interop.PowerPoint.Presentation presentation)
        {
            // The outer map ignores case to match the grouping and the slide lookup; each inner
            // shape map (created below) compares IDs ordinally.
            var slideShapeFiles = new Dictionary<string, Dictionary<string, List<PresLinkFilePathEntry>>>(StringComparer.OrdinalIgnoreCase);
            var errors = new List<PrimitivesResultError<GetPreslinkFilePathsErrorContext>>();

            // Null refs are dropped without an error, and refs whose SlideId differs only in case
            // fall into one group.
            foreach (var group in shapeRefs.Where(r => r != null).GroupBy(r => r.SlideId, StringComparer.OrdinalIgnoreCase))
            {
                // An unknown slide gives one SlideNotFound error for its whole group; none of that
                // group's shapes are checked or reported one by one.
                if (!slideIdToSlide.ContainsKey(group.Key))
                {
                    errors.Add(MakeError("SlideNotFound", "Slide '" + group.Key + "' was not found in the presentation.", group.Key, shapeId: null));
                    continue;
                }

                CollectFilePathsFromSlide(group.Key, group, slideShapeFiles, errors, presentation);
            }

            return (slideShapeFiles, errors);
        }

        private void CollectFilePathsFromSlide(
            string slideId,
            IEnumerable<ShapeRef> shapes,
            Dictionary<string, Dictionary<string, List<PresLinkFilePathEntry>>> slideShapeFiles,
            List<PrimitivesResultError<GetPreslinkFilePathsErrorContext>> errors,
            Microsoft.Office.Interop.PowerPoint.Presentation presentation)
        {
            foreach (var shapeRef in shapes)
            {
                // The parsed number is discarded; only the check matters, so "12" passes while
                // "12a" gets an InvalidArgument error, and the original string stays the key.
                if (!int.TryParse(shapeRef.Id, out _))
                {
                    errors.Add(MakeError("InvalidArgument", "Shape '" + shapeRef.Id + "' on slide '" + slideId + "' has a non-numeric ID.", slideId, shapeRef.Id));
                    continue;
                }

                // Catch so one unreadable shape doesn't fail the whole call.
                PresLinkFileContent[] contents;
                try
                {
                    // The open-presentation ID is computed again for each shape passed to the
                    // shim.
                    contents = _dmShim.GetPresLinkInfoForShape(shapeRef,
                        OpenPresentationIdHelper.GetOpenPresentationId(presentation));
                }
                catch (Exception ex)
                {
                    OfficeLogger.Warn($"Error reading PresLink data for shape '{shapeRef.Id}': {ex.Message}");
                    errors.Add(MakeError("ShapeTagReadFailed", "Shape '" + shapeRef.Id + "' on slide '" + slideId + "' has unreadable PresLink tags.", slideId, shapeRef.Id));
                    continue;
                }
                
                // The shim's null and empty results are told apart: null means the shape was not
                // found, while an empty array means the shape exists but has no PresLink tags.
                if (contents == null)
                {
                    errors.Add(MakeError("ShapeNotFound", "Shape '" + shapeRef.Id + "' was not found on slide '" + slideId + "'.", slideId, shapeRef.Id));
                    continue;
                }

                if (contents.Length == 0)
                {
                    errors.Add(MakeError("ShapeHasNoPresLinks", "Shape '" + shapeRef.Id + "' on slide '" + slideId + "' has no PresLink tags.", slideId, shapeRef.Id));
                    continue;
                }

                // Each entry joins folder and name, so FolderPath "Docs" and FileName "a.pptx"
                // give "Docs\a.pptx" on Windows.
                var files = contents.Select(c => new PresLinkFilePathEntry
                {
                    FilePath = Path.Combine(c.FolderPath, c.FileName)
                }).ToList();

                if (!slideShapeFiles.TryGetValue(slideId, out var shapeMap))
                {
                    shapeMap = new Dictionary<string, List<PresLinkFilePathEntry>>(StringComparer.Ordinal);
                    slideShapeFiles[slideId] = shapeMap;
                }

                // A repeated shape ID on the same slide queries the shim again and overwrites the
                // earlier list, since indexer assignment replaces it.
                shapeMap[shapeRef.Id] = files;
            }
        }

        private static Dictionary<string, Slide> BuildSlideIdLookup(Microsoft.Office.Interop.PowerPoint.Presentation presentation)
        {
            var lookup = new Dictionary<string, Slide>(StringComparer.OrdinalIgnoreCase);
            foreach (Slide slide in presentation.Slides)
            {
                // Indexer assignment keeps the last slide for any repeated key instead of throwing
                // on duplicates.
                lookup[slide.SlideID.ToString()] = slide;
            }

            return lookup;
        }

        /// <summary>
        /// The error context holds the slide and shape IDs, either of which is null when the error
        /// is not tied to one.
        /// </summary>
        private static PrimitivesResultError<GetPreslinkFilePathsErrorContext> MakeError(string code, string hostMessage, string? slideId, string? shapeId)
        {
            return new PrimitivesResultError<GetPreslinkFilePathsErrorContext>(
                code,
                hostMessage,
                new GetPreslinkFilePathsErrorContext(slideId, shapeId));
        }
    }
}

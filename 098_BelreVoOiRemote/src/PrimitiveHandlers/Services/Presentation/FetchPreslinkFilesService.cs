using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;

using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
    using Presentation = Microsoft.Office.Interop.PowerPoint.Presentation;

    /// <summary>
    /// Implementation of <see cref="IFetchPreslinkFilesService" /> — the host-side
    /// orchestration for the fetchPreslinkFiles primitive. Resolves the
    /// requested presentation, walks every requested shape, collects every PresLink tag
    /// referenced, reads each unique underlying file, builds one zip per unique
    /// file, and optionally exports the involved slides as a pptx.
    ///
    /// <para>
    /// The steps:
    /// <list type="number">
    ///   <item><see cref="FetchPreslinkFiles" /> — primitive entry, presentation lookup.</item>
    ///   <item><see cref="CollectPresLinkFilesFromSlides" /> — shape round assembles unique link keys per shape (the same key may appear on multiple shapes and slides).</item>
    ///   <item><see cref="ReadFilesAndBuildZips" /> — per-unique-link read and zip.</item>
    ///   <item><see cref="ExportCombinedPptx" /> — export of the involved slides.</item>
    /// </list>
    /// </para>
    ///
    /// <para>
    /// Both loop rounds <b>collect</b> errors into the shared <c>Errors</c> list and
    /// <b>keep going</b> on the rest, so the caller receives partial results together
    /// with the errors that occurred.
    /// </para>
    /// </summary>
    internal partial class FetchPreslinkFilesService : IFetchPreslinkFilesService
    {
        private readonly IPowerPointExporter _powerPointExporter;

        // ---------------------------------------------------------------------
        // Injected dependencies
        // ---------------------------------------------------------------------

        private readonly IPresentationByRefLocator _presentationLocator;
        private readonly IDMPowerPointShim         _dmShim;
        private readonly IPresLinkZipBuilder       _zipBuilder;

        public FetchPreslinkFilesService(
            IPresentationByRefLocator presentationLocator,
            IPowerPointExporter powerPointExporter,
            IDMPowerPointShim dmShim,
            IPresLinkZipBuilder zipBuilder)
        {
            _presentationLocator = presentationLocator ?? throw new ArgumentNullException(nameof(presentationLocator));
            _powerPointExporter  = powerPointExporter ?? throw new ArgumentNullException(nameof(powerPointExporter));
            _dmShim              = dmShim             ?? throw new ArgumentNullException(nameof(dmShim));
            _zipBuilder          = zipBuilder         ?? throw new ArgumentNullException(nameof(zipBuilder));
        }

        // ---------------------------------------------------------------------
        // Stateful sub-methods
        // ---------------------------------------------------------------------

        /// <summary>
        /// Pairs a <see cref="Microsoft.Office.Interop.PowerPoint.Slide" /> with its 1-based
        /// position in the presentation's slides collection. Stored in the lookup
        /// dictionary keyed by slide id (one entry per slide in the requested presentation).
        /// </summary>
        private readonly struct SlideLookupInfo
        {
            public readonly Slide Slide;
            public readonly int Index;

            public SlideLookupInfo(Slide slide, int index)
            {
                Slide = slide;
                Index = index;
            }
        }
        
        /// <summary>
        /// Mutable state accumulated across the steps:
        /// (1) <see cref="CollectPresLinkFilesFromSlides" /> fills the content map, the
        ///     slide/shape map and the errors;
        /// (2) <see cref="ReadFilesAndBuildZips" /> fills the zip map and the errors (bytes
        ///     filled into the content objects in-place);
        /// (3) <see cref="FetchPreslinkFiles" /> inspects <c>Errors.Count</c> to decide
        ///     whether to return the errors alongside the data.
        /// </summary>
        private sealed class PresLinkFetchState
        {
            public readonly Dictionary<string, PresLinkFileContent> LinkKeyToContent = new Dictionary<string, PresLinkFileContent>(StringComparer.Ordinal);

            public readonly Dictionary<string, string> LinkKeyToZip = new Dictionary<string, string>(StringComparer.Ordinal);

            // Nested map — outer key is slide id, inner key is shape id, value is the set of
            // link keys referenced by that shape.
            public readonly Dictionary<string, Dictionary<string, HashSet<string>>> SlideShapeLinks =
                new Dictionary<string, Dictionary<string, HashSet<string>>>(StringComparer.Ordinal);

            public readonly List<PrimitivesResultError<FetchPreslinkFilesErrorContext>> Errors =
                new List<PrimitivesResultError<FetchPreslinkFilesErrorContext>>();
        }

        // ---------------------------------------------------------------------
        // Public primitive entry
        // ---------------------------------------------------------------------
        
        /// <inheritdoc />
        public PrimitivesResult<FetchPreslinkFilesData, FetchPreslinkFilesErrorContext> FetchPreslinkFiles(
            IList<ShapeRef> shapeRefs,
            PresentationRef presentationRef,
            FetchPreslinkFilesOptions options)
        {
            // A null list is the only argument failure returned without data; null entries inside
            // the list are skipped later.
            if (shapeRefs == null)
            {
                return new PrimitivesResult<FetchPreslinkFilesData, FetchPreslinkFilesErrorContext>(
                    new[]
                    {
                        MakeError("InvalidArgument", "'shapeRefs' cannot be null.", slideId: null, shapeId: null)
                    });
            }

            var presentation = _presentationLocator.FindByRefOrActive(presentationRef);

            var slideIdToInfo = BuildSlideIdLookup(presentation);

            var state = new PresLinkFetchState();

            CollectPresLinkFilesFromSlides(shapeRefs, slideIdToInfo, state, presentation);
            ReadFilesAndBuildZips(state);

            // Export defaults to on when options or IncludePptFile is null. It runs after the zips
            // are built and is outside any try, so an export failure escapes the method rather
            // than being collected into Errors.
            var presentationEntry = ExportCombinedPptx(
                options?.IncludePptFile ?? true, shapeRefs, slideIdToInfo, presentation);

            // Only keys that zipped successfully appear here, so every LinkKeys entry in the
            // slides list may point to a key absent from LinkedFiles when its read or zip failed.
            var linkedFiles = state.LinkKeyToZip
                .Select(kvp => new LinkedFileEntry
                {
                    LinkKey   = kvp.Key,
                    ZipBase64 = kvp.Value,
                    FileName  = state.LinkKeyToContent[kvp.Key].FileName
                })
                .ToList();
            
            var slides = state.SlideShapeLinks
                .Select(slide => new SlideEntry
                {
                    SlideId = slide.Key,
                    Shapes = slide.Value
                        .Select(shape => new ShapeEntry { ShapeId = shape.Key, LinkKeys = shape.Value.ToList() })
                        .ToList()
                })
                .ToList();

            var data = new FetchPreslinkFilesData
            {
                Presentation = presentationEntry,
                LinkedFiles  = linkedFiles,
                Slides       = slides
            };

            // Data is returned in both cases; errors are attached only when at least one was
            // collected.
            return state.Errors.Count > 0
                ? new PrimitivesResult<FetchPreslinkFilesData, FetchPreslinkFilesErrorContext>(data, state.Errors)
                : new PrimitivesResult<FetchPreslinkFilesData, FetchPreslinkFilesErrorContext>(data);
        }

        // ---------------------------------------------------------------------
        // Private step 2: shape-level scan (collect errors, ship partial results)
        // ---------------------------------------------------------------------

        /// <summary>
        /// Walks every requested shape, looks up its PresLink tags, and accumulates
        /// unique link keys per shape. Lookup failures are <b>collected into
        /// <c>state.Errors</c></b> and the loop continues, so the caller gets
        /// everything that could be resolved even when one slide is unreachable.
        ///
        /// <para>
        /// Only the first content object per link key is kept, so each unique key
        /// contributes at most one zip across all slides. The same key may appear on
        /// multiple shapes and slides; each shape entry still lists it.
        /// </para>
        /// </summary>
        private void CollectPresLinkFilesFromSlides(
            IList<ShapeRef> shapeRefs,
            Dictionary<string, SlideLookupInfo> slideIdToInfo,
            PresLinkFetchState state,
            Presentation presentation)
        {
            foreach (var slideGroup in shapeRefs
                         .Where(r => r != null)
                         .GroupBy(r => r.SlideId, StringComparer.OrdinalIgnoreCase))
            {
                if (!slideIdToInfo.TryGetValue(slideGroup.Key, out var slideInfo))
                {
                    state.Errors.Add(MakeError(
                        code: "SlideNotFound",
                        hostMessage: $"Slide '{slideGroup.Key}' was not found in the presentation.",
                        slideId: slideGroup.Key,
                        shapeId: null));
                    continue;
                }

                CollectPresLinkFilesFromSlide(slideGroup.Key, slideGroup, state, presentation);
            }
        }

        private void CollectPresLinkFilesFromSlide(
            string slideId,
            IEnumerable<ShapeRef> shapes,
            PresLinkFetchState state,
            Presentation presentation)
        {
            foreach (var shapeRef in shapes)
            {
                PresLinkFileContent[] presLinks;

                // The shape id must parse as an int to be accepted, though the parsed value is not
                // used afterwards and the original string is passed on.
                if (!int.TryParse(shapeRef.Id, out var shapeId))
                {
                    state.Errors.Add(MakeError(
                        code: "InvalidArgument",
                        hostMessage: $"Shape '{shapeRef.Id}' on slide '{slideId}' has a non-numeric ID.",
                        slideId: slideId,
                        shapeId: shapeRef.Id));
                    continue;
                }

                try
                {
                    // Exceptions from the shim become a per-shape error so the remaining shapes
                    // are still scanned.
                    presLinks = _dmShim.GetPresLinkInfoForShape(shapeRef, OpenPresentationIdHelper.GetOpenPresentationId(presentation));
                }
                catch (Exception e)
                {
                    OfficeLogger.Warn($"Error reading PresLink data for shape '{shapeRef.Id}': {e.Message}");
                    state.Errors.Add(MakeError(
                        code: "ShapeTagReadFailed",
                        hostMessage: $"Shape '{shapeRef.Id}' on slide '{slideId}' has unreadable PresLink tags.",
                        slideId: slideId,
                        shapeId: shapeRef.Id));
                    continue;
                }

                // A null array is read as the shape missing from the slide, while an empty array
                // means the shape exists but has no tags; the two cases give different error
                // codes.
                if (presLinks == null)
                {
                    state.Errors.Add(MakeError(
                        code: "ShapeNotFound",
                        hostMessage: $"Shape '{shapeRef.Id}' was not found on slide '{slideId}'.",
                        slideId: slideId,
                        shapeId: shapeRef.Id));
                    continue;
                }
                
                if (presLinks.Length == 0)
                {
                    state.Errors.Add(MakeError(
                        code: "ShapeHasNoPresLinks",
                        hostMessage: $"Shape '{shapeRef.Id}' on slide '{slideId}' has no PresLink tags.",
                        slideId: slideId,
                        shapeId: shapeRef.Id));
                    continue;
                }

                // The same link key may appear on multiple shapes; only the first content
                // object per key is kept, so each underlying file is read and zipped once.
                foreach (var presLinkFile in presLinks)
                {
                    var linkKey = ComputeLinkKey(presLinkFile);

                    // The first content object for a key wins; later duplicates are dropped, so
                    // their bytes are never read.
                    if (!state.LinkKeyToContent.ContainsKey(linkKey))
                    {
                        state.LinkKeyToContent[linkKey] = presLinkFile;
                    }
                    
                    // Slide and shape entries are created only when at least one link is present,
                    // so shapes with errors never appear in SlideShapeLinks.
                    if (!state.SlideShapeLinks.TryGetValue(slideId, out var shapeLinks))
                    {
                        shapeLinks = new Dictionary<string, HashSet<string>>(StringComparer.Ordinal);
                        state.SlideShapeLinks[slideId] = shapeLinks;
                    }

                    if (!shapeLinks.TryGetValue(shapeRef.Id, out var linkKeys))
                    {
                        linkKeys = new HashSet<string>(StringComparer.Ordinal);
                        shapeLinks[shapeRef.Id] = linkKeys;
                    }

                    // The set keeps each key once per shape even when a shape holds two tags that
                    // hash to the same key.
                    linkKeys.Add(linkKey);
                }
            }
        }

        // ---------------------------------------------------------------------
        // Private step 3: file read + zip build (collect errors, skip failed files)
        // ---------------------------------------------------------------------

        /// <summary>
        /// Reads every unique file, then builds one zip per unique file.
        /// A failed read is recorded in <c>state.Errors</c> and that file is skipped;
        /// zip-build failures are reported by the zip builder into the same list and
        /// leave no zip entry for that link key.
        /// </summary>
        /// <param name="state">
        /// Accumulator state. <see cref="PresLinkFileContent.Bytes" /> is filled in
        /// place by each successful read; <c>LinkKeyToZip</c> is populated with one
        /// entry per successfully zipped link key.
        /// </param>
        private void ReadFilesAndBuildZips(PresLinkFetchState state)
        {
            foreach (var kvp in state.LinkKeyToContent)
            {
                var linkKey = kvp.Key;
                var f = kvp.Value;

                byte[] bytes;
                try
                {
                    bytes = _dmShim.ReadPresLinkFileBytes(f.FolderPath, f.FileName, f.FileUID);
                }
                catch (Exception e)
                {
                    OfficeLogger.Warn($"Error reading linked file '{f.FileName}': {e.Message}");
                    // The error carries no slide or shape id because one key can be shared by many
                    // shapes.
                    state.Errors.Add(MakeError(
                        code: "LinkedFileUnavailable",
                        hostMessage: "The linked file could not be read.",
                        slideId: null,
                        shapeId: null));
                    continue;
                }

                // The bytes are stored on the shared content object so the zip builder can read
                // them from it.
                f.Bytes = bytes;

                // The builder adds its own errors to the shared list and returns null on failure,
                // which leaves no zip entry for that key.
                var zipBase64 = _zipBuilder.BuildSingleFileZip(f, f.FileName, state.Errors);
                if (zipBase64 != null)
                {
                    state.LinkKeyToZip[linkKey] = zipBase64;
                }
            }
        }

        // ---------------------------------------------------------------------
        // Step 4: Build PresLinkable ppt file
        // ---------------------------------------------------------------------

        private PresentationEntry ExportCombinedPptx(
            bool shouldInclude,
            IList<ShapeRef> shapeRefs,
            Dictionary<string, SlideLookupInfo> slideIdToInfo,
            Presentation presentation)
        {
            if (!shouldInclude)
            {
                return null;
            }

            // Slide ids come from the raw shape references, including ones whose shapes failed in
            // the scan, so a slide is exported whenever its id resolves, even if no link was read
            // from it.
            var distinctIndices = shapeRefs
                .Where(r => r != null && slideIdToInfo.ContainsKey(r.SlideId))
                .Select(r => slideIdToInfo[r.SlideId].Index)
                .Distinct()
                .OrderBy(i => i)
                .ToArray();

            if (distinctIndices.Length == 0)
            {
                return null;
            }

            // The interop Range call takes an object array, so each int index is boxed.
            object[] indexArray = distinctIndices.Select(i => (object)i).ToArray();
            var slideRange = presentation.Slides.Range(indexArray);

            var pptBytes = _powerPointExporter.ExportSlidesAsBytes(slideRange);

            var fileName = presentation.Name;
            // When the presentation name has no extension, ".pptx" is added; "Deck" becomes
            // "Deck.pptx", while "Deck.pptm" stays as it is.
            if (string.IsNullOrEmpty(Path.GetExtension(fileName)))
            {
                fileName += ".pptx";
            }

            // Wrap the .pptx bytes in the same single-file zip format used for the
            // linked files.
            var pptZipBase64 = ZipHelper.BuildSingleFileZip(pptBytes, fileName);

            return new PresentationEntry
            {
                PresentationId = OpenPresentationIdHelper.GetOpenPresentationId(presentation),
                ZipBase64      = Convert.ToBase64String(pptZipBase64),
                FileName       = fileName
            };
        }

        // ---------------------------------------------------------------------
        // Private helpers
        // ---------------------------------------------------------------------

        /// <summary>
        /// One-time pass that materialises every slide's 1-based position alongside its
        /// <c>SlideID</c>. Called once per <see cref="FetchPreslinkFiles" /> invocation;
        /// avoids re-walking the slides collection per requested shape.
        /// </summary>
        private static Dictionary<string, SlideLookupInfo> BuildSlideIdLookup(Presentation presentation)
        {
            var dict = new Dictionary<string, SlideLookupInfo>(StringComparer.OrdinalIgnoreCase);

            var index = 1;
            // The position starts at 1 to match the 1-based indices that Slides.Range expects.
            foreach (Slide slide in presentation.Slides)
            {
                // Slide ids are stored as decimal strings and compared without regard to case, to
                // match the string ids in the shape references.
                dict[slide.SlideID.ToString()] = new SlideLookupInfo(slide, index);
                index += 1;
            }

            return dict;
        }

        /// <summary>
        /// Path-based link key. Pure function of <c>(FolderPath, FileName, FileUID)</c>,
        /// lowercased and hashed with SHA-256 into a lowercase hex string.
        /// </summary>
        private static string ComputeLinkKey(PresLinkFileContent content)
        {
            var seed = new StringBuilder();
            // Fields are joined with '|' so that adjacent values cannot run together into the same
            // seed; a null field appends nothing.
            seed.Append(content.FolderPath);
            seed.Append('|');
            seed.Append(content.FileName);
            seed.Append('|');
            seed.Append(content.FileUID);

            using (var sha256 = SHA256.Create())
            {
                // The whole seed is lowercased before hashing, so paths, names and UIDs that
                // differ only in case map to the same link key and the same zip.
                var hashBytes = sha256.ComputeHash(Encoding.UTF8.GetBytes(seed.ToString().ToLowerInvariant()));
                // BitConverter gives "AB-CD-..." pairs; stripping the dashes and lowercasing
                // yields 64 lowercase hex characters for the 32-byte SHA-256 digest.
                return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant();
            }
        }

        /// <summary>Builds a PrimitivesResultError with Code+HostMessage and an optional slide/shape context.</summary>
        private static PrimitivesResultError<FetchPreslinkFilesErrorContext> MakeError(
            string code,
            string hostMessage,
            string slideId,
            string shapeId)
        {
            return new PrimitivesResultError<FetchPreslinkFilesErrorContext>(
                code,
                hostMessage,
                new FetchPreslinkFilesErrorContext(slideId, shapeId));
        }
    }
}

/*
 * Builds the schema Presentation from a PowerPoint interop presentation, filling in only the parts
 * that the ExtractorFilterOptions ask for. Extract is the entry point. It reads the notes master
 * at most once, then calls the Populate methods for presentation properties, designs and slides,
 * and finally extracts the notes master itself, handing the same master object to every slide.
 * Each COM read goes through ComSafeAccessor, and a null result from it is treated as a missing
 * value, so a part that cannot be read is left null. Nested objects are handed to the other
 * extractor classes.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using static BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers.NullableConversionExtensions;
using Presentation = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Presentation;
using Design = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Design;
using Slide = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Slide;
using DocumentProperty = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.DocumentProperty;
using PageSetup = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.PageSetup;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class PresentationExtractor
    {
        /// <summary>
        /// Returns a new Presentation whose unrequested parts stay null. Each of the four parts is
        /// controlled by its own flag on the options.
        /// </summary>
        public static Presentation Extract(Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation, ExtractorFilterOptions options = null)
        {
            // A null options argument is replaced with defaults, so the rest of the method never
            // has to check it.
            options ??= new ExtractorFilterOptions();

            // The notes master is fetched when slides might need notes pages or when the master is
            // wanted itself. A missing SlidesFilter counts as needing notes pages. Otherwise it
            // stays null and no COM call is made.
            var isNotesMasterNeeded = (options.SlidesFilter?.ShouldExtractNotesPage ?? true) || options.ShouldExtractNotesMaster;
            var notesMaster = isNotesMasterNeeded ? ComSafeAccessor.TryGet(() => interopPresentation.NotesMaster) : null;

            var presentation = new Presentation();

            if (options.ShouldExtractPresentation)
            {
                PopulatePresentationProperties(presentation, interopPresentation, options.PresentationFilter);
            }

            if (options.ShouldExtractDesigns)
            {
                PopulateDesigns(presentation, interopPresentation, options);
            }

            if (options.ShouldExtractSlides)
            {
                PopulateSlides(presentation, interopPresentation, options, notesMaster);
            }

            if (options.ShouldExtractNotesMaster)
            {
                // Reuses the master read at the top instead of reading it again. It is null here
                // if that read returned null.
                presentation.NotesMaster = MasterExtractor.Extract(notesMaster, null);
            }

            return presentation;
        }

        /// <summary>
        /// Leaves Designs null when the collection can't be read. Otherwise it creates a list with
        /// one entry per interop design, in collection order, each shaped by DesignsFilter.
        /// </summary>
        private static void PopulateDesigns(Presentation presentation, Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation, ExtractorFilterOptions options)
        {
            var interopDesigns = ComSafeAccessor.TryGet(() => interopPresentation.Designs);

            if (interopDesigns == null)
            {
                return;
            }

            presentation.Designs = new List<Design>();
            foreach (Microsoft.Office.Interop.PowerPoint.Design interopDesign in interopDesigns)
            {
                var design = DesignExtractor.Extract(interopDesign, options.DesignsFilter);

                presentation.Designs.Add(design);
            }
        }

        /// <summary>
        /// Leaves Slides null when the collection can't be read. Otherwise only the slides that
        /// SlidesFilterer yields for these options are extracted, each one receiving the shared
        /// notes master.
        /// </summary>
        private static void PopulateSlides(Presentation presentation, Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation, ExtractorFilterOptions options, Microsoft.Office.Interop.PowerPoint.Master notesMaster)
        {
            var interopSlides = ComSafeAccessor.TryGet(() => interopPresentation.Slides);

            if (interopSlides == null)
            {
                return;
            }

            presentation.Slides = new List<Slide>();
            foreach (Microsoft.Office.Interop.PowerPoint.Slide interopSlide in SlidesFilterer.Filter(interopSlides, options))
            {
                var slide = SlideExtractor.Extract(interopSlide, options, notesMaster);

                presentation.Slides.Add(slide);
            }
        }

        /// <summary>
        /// Each block runs only when ShouldExtract lets its property group through, and a null
        /// filter lets every group through. The groups are independent, so a group that fails to
        /// read leaves only its own field null.
        /// </summary>
        private static void PopulatePresentationProperties(Presentation presentation, Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation, PresentationFilterOptions filter)
        {
            if (ShouldExtract(filter, PresentationPropertyFilterType.Source))
            {
                presentation.Source = new PresentationSource
                {
                    Name = ComSafeAccessor.TryGet(() => interopPresentation.Name),
                    FullName = ComSafeAccessor.TryGet(() => interopPresentation.FullName),
                    Path = ComSafeAccessor.TryGet(() => interopPresentation.Path)
                };
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.ExtraColors))
            {
                presentation.ExtraColors = ExtractExtraColors(interopPresentation);
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.Tags))
            {
                presentation.Tags = TagsExtractor.ExtractTags(ComSafeAccessor.TryGet(() => interopPresentation.Tags));
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.BuiltInDocumentProperties))
            {
                // The 'as' cast turns a returned object that is not a DocumentProperties into
                // null, which ExtractDocumentProperties then maps to a null list.
                presentation.BuiltInDocumentProperties = ExtractDocumentProperties(ComSafeAccessor.TryGet(() => interopPresentation.BuiltInDocumentProperties as DocumentProperties));
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.CustomDocumentProperties))
            {
                presentation.CustomDocumentProperties = ExtractDocumentProperties(ComSafeAccessor.TryGet(() => interopPresentation.CustomDocumentProperties as DocumentProperties));
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.PageSetup))
            {
                presentation.PageSetup = ExtractPageSetup(interopPresentation);
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.Runtime))
            {
                // Tri-state mapping: msoTrue gives true, any other readable value gives false, and
                // an unreadable value gives null.
                var saved = ComSafeAccessor.TryGetAsNullable(() => interopPresentation.Saved);
                var readOnly = ComSafeAccessor.TryGetAsNullable(() => interopPresentation.ReadOnly);

                presentation.Runtime = new PresentationRuntime
                {
                    Saved = saved is null ? null : saved.Value.Equals(MsoTriState.msoTrue),
                    ReadOnly = readOnly is null ? null : readOnly.Value.Equals(MsoTriState.msoTrue),
                    Application = ApplicationExtractor.Extract(ComSafeAccessor.TryGet(() => interopPresentation.Application)),
                    Windows = WindowExtractor.ExtractWindows(ComSafeAccessor.TryGet(() => interopPresentation.Windows)),
                    SlideShowWindow = SlideShowWindowExtractor.Extract(ComSafeAccessor.TryGet(() => interopPresentation.SlideShowWindow)),
                };
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.Sections))
            {
                presentation.Sections = SectionsExtractor.ExtractSections(ComSafeAccessor.TryGet(() => interopPresentation.SectionProperties));
            }

            if (ShouldExtract(filter, PresentationPropertyFilterType.SlideShowSettings))
            {
                presentation.SlideShowSettings = SlideShowSettingsExtractor.Extract(ComSafeAccessor.TryGet(() => interopPresentation.SlideShowSettings));
            }
        }

        /// <summary>
        /// A missing filter means no restriction, so every property group is extracted.
        /// </summary>
        private static bool ShouldExtract(PresentationFilterOptions filter, PresentationPropertyFilterType property)
        {
            return filter?.ShouldExtract(property) ?? true;
        }

        /// <summary>
        /// Returns null for a missing collection or for a count that is unreadable, zero or
        /// negative, so an empty collection yields null rather than an empty list. Items are read
        /// by 1-based index and unreadable items are skipped. For example, with a Count of 5 and
        /// item 3 unreadable, the list holds four entries.
        /// </summary>
        private static List<DocumentProperty> ExtractDocumentProperties(DocumentProperties interopProperties)
        {
            if (interopProperties == null)
            {
                return null;
            }

            var count = ComSafeAccessor.TryGet(() => (int?)interopProperties.Count);
            if (count is null or <= 0)
            {
                return null;
            }

            var docProperties = new List<DocumentProperty>();
            for (int i = 1; i <= count; i++)
            {
                // Copied so that the lambda captures this iteration's value instead of the shared
                // loop variable.
                var index = i;
                var interopProperty = ComSafeAccessor.TryGet(() => interopProperties[index]);
                if (interopProperty != null)
                {
                    // LinkSource is read only when LinkToContent is true. A null LinkToContent
                    // counts as false, which leaves LinkSource null.
                    var linkToContent = ComSafeAccessor.TryGetAsNullable(() => interopProperty.LinkToContent);
                    var docProperty = new DocumentProperty
                    {
                        Name = ComSafeAccessor.TryGet(() => interopProperty.Name),
                        Value = ComSafeAccessor.TryGet<object>(() => interopProperty.Value),
                        Type = ComSafeAccessor.TryGetAsNullable(() => interopProperty.Type).ConvertIfHasValue(DocumentPropertyEnumConverter.ConvertDocumentPropertyType),
                        LinkToContent = linkToContent,
                        LinkSource = linkToContent.GetValueOrDefault() ? ComSafeAccessor.TryGet(() => interopProperty.LinkSource) : null
                    };

                    docProperties.Add(docProperty);
                }
            }

            return docProperties;
        }

        /// <summary>
        /// Returns null when the collection can't be read, but an empty list when none of its
        /// colors are valid. Each entry is read as an int and kept only if ColorConverter accepts
        /// it as an OLE color, then stored as its hex string.
        /// </summary>
        private static List<ExtraColor> ExtractExtraColors(Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation)
        {
            var interopColors = ComSafeAccessor.TryGet(() => interopPresentation.ExtraColors);
            if (interopColors == null)
            {
                return null;
            }

            var officeColors = new List<ExtraColor>();
            foreach (int color in interopColors)
            {
                if (ColorConverter.IsOleColorValid(color))
                {
                    var officeColor = new ExtraColor
                    {
                        Rgb = ColorConverter.OleToHexColor(color)
                    };

                    officeColors.Add(officeColor);
                }
            }

            return officeColors;
        }

        /// <summary>
        /// Each page setup field is read and converted on its own, so one unreadable field leaves
        /// only that field null. The whole result is null only when PageSetup itself can't be read.
        /// </summary>
        private static PageSetup ExtractPageSetup(Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation)
        {
            var interopPageSetup = ComSafeAccessor.TryGet(() => interopPresentation.PageSetup);
            if (interopPageSetup == null)
            {
                return null;
            }

            return new PageSetup
            {
                FirstSlideNumber = ComSafeAccessor.TryGetAsNullable(() => interopPageSetup.FirstSlideNumber),
                NotesOrientation = ComSafeAccessor.TryGetAsNullable(() => interopPageSetup.NotesOrientation).ConvertIfHasValue(OrientationEnumConverter.ConvertOrientation),
                SlideOrientation = ComSafeAccessor.TryGetAsNullable(() => interopPageSetup.SlideOrientation).ConvertIfHasValue(OrientationEnumConverter.ConvertOrientation),
                SlideHeight = ComSafeAccessor.TryGetAsNullable(() => interopPageSetup.SlideHeight),
                SlideWidth = ComSafeAccessor.TryGetAsNullable(() => interopPageSetup.SlideWidth),
                SlideSize = ComSafeAccessor.TryGetAsNullable(() => interopPageSetup.SlideSize).ConvertIfHasValue(SlideSizeTypeEnumConverter.ConvertSlideSizeType)
            };
        }
    }
}

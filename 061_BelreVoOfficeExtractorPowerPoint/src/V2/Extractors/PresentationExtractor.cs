/*
 * Assembles a Presentation from its cached form. It first tests the query's compiled where clause
 * and then hands each part to its own extractor along with the matching sub-query. A null cache or
 * query, or a rejected presentation, gives null, which drops every part at once.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class PresentationExtractor
    {
        public static Presentation ExtractPresentation(ICachedPresentation cached, PresentationQuery query)
        {
            if (cached == null || query == null) return null;

            CompiledPresentationWhere compiledWhere = CompiledPresentationWhere.From(query.Where);

            if (compiledWhere != null && compiledWhere.Matches(cached) == false) return null;

            // No flags guard the parts here; each extractor receives its sub-query and decides for
            // itself what to produce. Built-in and custom document properties go through the same
            // extractor, each with its own cached list and sub-query.
            return new Presentation
            {
                Source = PresentationSourceExtractor.ExtractPresentationSource(cached.Source, query.Source),
                Slides = SlidesExtractor.ExtractSlides(cached.Slides, query.Slides),
                Designs = DesignsExtractor.ExtractDesigns(cached.Designs, query.Designs),
                ExtraColors = ExtraColorsExtractor.ExtractExtraColors(cached.ExtraColors, query.ExtraColors),
                Tags = TagsExtractor.ExtractTags(cached.Tags, query.Tags),
                NotesMaster = MasterExtractor.ExtractMaster(cached.NotesMaster, query.NotesMaster),
                BuiltInDocumentProperties = DocumentPropertyExtractor.ExtractDocumentProperties(cached.BuiltInDocumentProperties, query.BuiltInDocumentProperties),
                CustomDocumentProperties = DocumentPropertyExtractor.ExtractDocumentProperties(cached.CustomDocumentProperties, query.CustomDocumentProperties),
                PageSetup = PageSetupExtractor.ExtractPageSetup(cached.PageSetup, query.PageSetup),
                Runtime = PresentationRuntimeExtractor.ExtractRuntime(cached.Runtime, query.Runtime),
                Sections = SectionsExtractor.ExtractSections(cached.Sections, query.Sections),
                SlideShowSettings = SlideShowSettingsExtractor.ExtractSlideShowSettings(cached.SlideShowSettings, query.SlideShowSettings),
                Fonts = PresentationFontsExtractor.ExtractFonts(cached.Fonts, query.Fonts)
            };
        }
    }
}

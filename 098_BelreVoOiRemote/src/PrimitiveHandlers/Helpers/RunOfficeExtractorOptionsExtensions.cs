/*
 * Converts the nested run-option DTO tree into the Office Extractor's ExtractorFilterOptions. Each
 * mapper returns null for a null DTO, so sections that are absent from the request stay absent in
 * the domain options rather than becoming empty filters. Slide filtering and slide ranges are both
 * built from the same Slides DTO. Nine top-level flags are gathered into one
 * PresentationFilterOptions. Every shape-like section (slide shapes, master shapes, layout shapes,
 * table cell shapes) shares FillShapeSectionFields for its common fields. That helper recurses
 * through tables, cells and text frames as deep as the DTO goes.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers;

/// <summary>
/// Extension methods for mapping primitive run options to the Office Extractor PowerPoint domain filter options.
/// </summary>
public static class RunOfficeExtractorOptionsExtensions
{
    /// <summary>
    /// Converts the primitive <see cref="RunOfficeExtractorOptions"/> into the domain
    /// <see cref="ExtractorFilterOptions"/> consumed by the Office Extractor engine.
    /// </summary>
    /// <param name="options">The primitive filter options, or <c>null</c> for no filtering.</param>
    /// <returns>The corresponding domain filter options, or <c>null</c> if <paramref name="options"/> is <c>null</c>
    /// or contains no options.</returns>
    public static ExtractorFilterOptions? ToExtractorFilterOptions(this RunOfficeExtractorOptions? options)
    {
        // Null options and options without Filters both mean no filtering at all.
        if (options?.Filters is null)
        {
            return null;
        }

        var filtersDto = options.Filters;
        // The presentation filter is built first so that its nullness can join the emptiness check
        // below.
        var presentationFilter = MapPresentationFilter(filtersDto);

        // Only a fully empty Filters object yields null. A Slides DTO with Include set to false
        // still produces options, because an explicit exclusion differs from no instruction.
        if (filtersDto.Slides is null && filtersDto.Designs is null && filtersDto.NotesMaster is null && presentationFilter is null)
        {
            return null;
        }

        return new ExtractorFilterOptions
        {
            SlidesFilter = MapSlidesFilter(filtersDto.Slides),
            IncludeSlideRanges = MapSlideRanges(filtersDto.Slides),
            DesignsFilter = MapDesignsFilter(filtersDto.Designs),
            NotesMasterFilter = MapBasicFilter(filtersDto.NotesMaster),
            PresentationFilter = presentationFilter,
        };
    }

    private static SlidesFilterOptions? MapSlidesFilter(SlidesFilterDto? dto)
    {
        if (dto is null)
        {
            return null;
        }

        return new SlidesFilterOptions
        {
            Include = dto.Include,
            Tags = MapBasicFilter(dto.Tags),
            Background = MapBasicFilter(dto.Background),
            HeadersFooters = MapBasicFilter(dto.HeadersFooters),
            NotesPage = MapBasicFilter(dto.NotesPage),
            Shapes = MapShapesFilter(dto.Shapes),
        };
    }

    /// <summary>
    /// Ranges apply only to included slides, so the result is null when Slides is absent, when
    /// Include equals false, or when both Ranges and Ids are missing. Non-null but empty lists give
    /// an empty list rather than null.
    /// </summary>
    private static IList<SlideRange>? MapSlideRanges(SlidesFilterDto? dto)
    {
        if (dto is null or { Include: false } || (dto.Ranges is null && dto.Ids is null))
        {
            return null;
        }

        var slideRanges = new List<SlideRange>();

        // Example: Ranges with two entries and Ids ["a"] give three SlideRange values, with ranges
        // first in their given order and then ids.
        if (dto.Ranges is not null)
        {
            slideRanges.AddRange(dto.Ranges.Select(MapSlideRange));
        }

        if (dto.Ids is not null)
        {
            slideRanges.AddRange(dto.Ids.Select(SlideRange.FromSlideId));
        }

        return slideRanges;
    }

    /// <summary>
    /// Include is copied as given, so its tri-state or default meaning is left to the extractor.
    /// </summary>
    private static BasicFilterOptions? MapBasicFilter(BasicFilterDto? dto) => dto is null
        ? null
        : new BasicFilterOptions
        {
            Include = dto.Include,
        };

    private static ShapesFilterOptions? MapShapesFilter(ShapesFilterDto? dto) => dto is null
        ? null
        : FillShapeSectionFields(new ShapesFilterOptions
        {
            IncludeRefs = dto.Refs?.Select(r => new OfficeExtractorShapeRef(r.SlideId, r.ShapeId, r.Name, r.ChildShapeIds?.Count > 0 ? r.ChildShapeIds : null)).ToList(),
        }, dto);

    /// <summary>
    /// IncludeBackground reads only the Include flag of Background, so a missing Background gives
    /// null instead of a nested filter.
    /// </summary>
    private static TableContentFilterOptions? MapTableContentFilter(TableContentFilterDto? dto) => dto is null
        ? null
        : new TableContentFilterOptions
        {
            Include = dto.Include,
            IncludeBackground = dto.Background?.Include,
            Cell = MapTableCellFilter(dto.Cell),
            Range = dto.Range is null
                ? null
                : new CellRangeFilter
                {
                    StartRowIndex = dto.Range.StartRowIndex,
                    EndRowIndex = dto.Range.EndRowIndex,
                    StartColumnIndex = dto.Range.StartColumnIndex,
                    EndColumnIndex = dto.Range.EndColumnIndex,
                },
        };

    private static TableCellFilterOptions? MapTableCellFilter(TableCellFilterDto? dto) => dto is null
        ? null
        : new TableCellFilterOptions
        {
            Include = dto.Include,
            Borders = MapBasicFilter(dto.Borders),
            CellShapeFilter = MapCellShapeFilter(dto.Shape),
        };

    /// <summary>
    /// Cell shapes have no extra fields of their own, so only the shared shape section fields are
    /// filled.
    /// </summary>
    private static CellShapeSectionFilterOptions? MapCellShapeFilter(CellShapeSectionFilterDto? dto) => dto is null
        ? null
        : FillShapeSectionFields(new CellShapeSectionFilterOptions(), dto);

    private static TextFrameFilterOptions? MapTextFrameFilter(TextFrameFilterDto? dto) => dto is null
        ? null
        : new TextFrameFilterOptions
        {
            Include = dto.Include,
            Text = MapBasicFilter(dto.Text),
            TextFrameFormat = MapBasicFilter(dto.TextFrameFormat),
            Paragraphs = MapParagraphFilter(dto.Paragraphs),
        };

    private static ParagraphFilterOptions? MapParagraphFilter(ParagraphFilterDto? dto) => dto is null
        ? null
        : new ParagraphFilterOptions
        {
            Include = dto.Include,
            Text = MapBasicFilter(dto.Text),
            ParagraphFormat = MapBasicFilter(dto.ParagraphFormat),
            Runs = MapRunFilter(dto.Runs),
        };

    private static RunFilterOptions? MapRunFilter(RunFilterDto? dto) => dto is null
        ? null
        : new RunFilterOptions
        {
            Include = dto.Include,
            Text = MapBasicFilter(dto.Text),
            RunFormat = MapBasicFilter(dto.RunFormat),
        };

    private static DesignsFilterOptions? MapDesignsFilter(DesignsFilterDto? dto) => dto is null
        ? null
        : new DesignsFilterOptions
        {
            Include = dto.Include,
            FontSchema = MapBasicFilter(dto.FontSchema),
            ColorSchema = MapBasicFilter(dto.ColorSchema),
            TextStyles = MapBasicFilter(dto.TextStyles),
            MasterShapes = MapMasterShapes(dto.MasterShapes),
            CustomLayouts = MapCustomLayoutsFilter(dto.CustomLayouts),
        };

    /// <summary>
    /// Returns null unless at least one of the nine presentation-level sections is present, and
    /// each present one maps to a BasicFilterOptions.
    /// </summary>
    private static PresentationFilterOptions? MapPresentationFilter(FiltersDto filters)
    {
        if (filters.Source is null && filters.ExtraColors is null && filters.Tags is null
            && filters.BuiltInDocumentProperties is null && filters.CustomDocumentProperties is null
            && filters.PageSetup is null && filters.Runtime is null && filters.Sections is null
            && filters.SlideShowSettings is null)
        {
            return null;
        }

        return new PresentationFilterOptions
        {
            Source = MapBasicFilter(filters.Source),
            ExtraColors = MapBasicFilter(filters.ExtraColors),
            Tags = MapBasicFilter(filters.Tags),
            BuiltInDocumentProperties = MapBasicFilter(filters.BuiltInDocumentProperties),
            CustomDocumentProperties = MapBasicFilter(filters.CustomDocumentProperties),
            PageSetup = MapBasicFilter(filters.PageSetup),
            Runtime = MapBasicFilter(filters.Runtime),
            Sections = MapBasicFilter(filters.Sections),
            SlideShowSettings = MapBasicFilter(filters.SlideShowSettings),
        };
    }

    private static CustomLayoutsFilterOptions? MapCustomLayoutsFilter(CustomLayoutsFilterDto? dto) => dto is null
        ? null
        : new CustomLayoutsFilterOptions
        {
            Include = dto.Include,
            Names = dto.Names,
            Background = MapBasicFilter(dto.Background),
            HeadersFooters = MapBasicFilter(dto.HeadersFooters),
            Shapes = MapLayoutShapes(dto.Shapes),
        };

    /// <summary>
    /// A non-empty Id wins and Start and End are ignored. Otherwise a missing Start falls back to
    /// its type's default (zero for a number), and End is passed through as it is, possibly null.
    /// </summary>
    private static SlideRange MapSlideRange(SlideRangeDto dto) =>
        !string.IsNullOrEmpty(dto.Id)
            ? SlideRange.FromSlideId(dto.Id)
            : SlideRange.FromIndexRange(dto.Start.GetValueOrDefault(), dto.End);

    /// <summary>
    /// Master shapes are referenced by shape id alone, while layout shapes below also need the
    /// layout name.
    /// </summary>
    private static MasterShapesFilterOptions? MapMasterShapes(MasterShapesFilterDto? dto) => dto is null
        ? null
        : FillShapeSectionFields(new MasterShapesFilterOptions
        {
            IncludeRefs = dto.Refs?.Select(r => new OfficeExtractorMasterShapeRef(r.ShapeId)).ToList(),
        }, dto);

    private static LayoutShapesFilterOptions? MapLayoutShapes(LayoutShapesFilterDto? dto) => dto is null
        ? null
        : FillShapeSectionFields(new LayoutShapesFilterOptions
        {
            IncludeRefs = dto.Refs?.Select(r => new OfficeExtractorLayoutShapeRef(r.LayoutName, r.ShapeId)).ToList(),
        }, dto);

    /// <summary>
    /// The generic parameter lets each subtype come back with its own type after its type-specific
    /// IncludeRefs has been set by the caller's initializer. The instance passed in is mutated and
    /// returned.
    /// </summary>
    private static T FillShapeSectionFields<T>(T options, BaseShapeSectionFilterDto dto)
        where T : ShapeSectionFilterOptions
    {
        options.Include = dto.Include;
        // Tables can hold cells whose shape filter maps back through this method, so the recursion
        // follows the DTO nesting.
        options.TableFilter = MapTableContentFilter(dto.Table);
        options.TextFrame = MapTextFrameFilter(dto.TextFrame);
        options.Fill = MapBasicFilter(dto.Fill);
        options.Border = MapBasicFilter(dto.Border);
        options.Tags = MapBasicFilter(dto.Tags);
        options.Glow = MapBasicFilter(dto.Glow);
        options.Reflection = MapBasicFilter(dto.Reflection);
        options.Shadow = MapBasicFilter(dto.Shadow);
        options.SoftEdge = MapBasicFilter(dto.SoftEdge);
        options.Callout = MapBasicFilter(dto.Callout);
        options.TextEffectFormat = MapBasicFilter(dto.TextEffectFormat);
        options.PictureFormat = MapBasicFilter(dto.PictureFormat);
        options.Chart = MapBasicFilter(dto.Chart);
        options.ConnectorFormat = MapBasicFilter(dto.ConnectorFormat);
        options.PlaceholderFormat = MapBasicFilter(dto.PlaceholderFormat);
        return options;
    }
}

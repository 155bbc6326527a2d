/*
 * Shared shape of the shape-section filters: a nullable Include flag plus one child filter per
 * shape aspect. Tables and text frames get their own nested filter types, and every other aspect
 * gets a plain BasicFilterDto. Layout, master and slide shape filters derive from it and add a
 * Refs list, while the table-cell variant adds nothing.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public abstract class BaseShapeSectionFilterDto : IRunOfficeExtractorFilterDto
    {
        public bool? Include { get; set; }

        public TableContentFilterDto Table { get; set; }

        public TextFrameFilterDto TextFrame { get; set; }

        public BasicFilterDto Fill { get; set; }

        public BasicFilterDto Border { get; set; }

        public BasicFilterDto Tags { get; set; }

        public BasicFilterDto Glow { get; set; }

        public BasicFilterDto Reflection { get; set; }

        public BasicFilterDto Shadow { get; set; }

        public BasicFilterDto SoftEdge { get; set; }

        public BasicFilterDto Callout { get; set; }

        public BasicFilterDto TextEffectFormat { get; set; }

        public BasicFilterDto PictureFormat { get; set; }

        public BasicFilterDto Chart { get; set; }

        public BasicFilterDto ConnectorFormat { get; set; }

        public BasicFilterDto PlaceholderFormat { get; set; }
    }
}

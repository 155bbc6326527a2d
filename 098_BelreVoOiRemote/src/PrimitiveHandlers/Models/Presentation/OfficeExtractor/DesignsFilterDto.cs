/*
 * Filters designs, with leaf filters for font schema, color schema and text styles, and nested
 * filters for master shapes and custom layouts.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class DesignsFilterDto : IRunOfficeExtractorFilterDto
    {
        /// <inheritdoc />
        public bool? Include { get; set; }

        public BasicFilterDto FontSchema { get; set; }

        public BasicFilterDto ColorSchema { get; set; }

        public BasicFilterDto TextStyles { get; set; }

        public MasterShapesFilterDto MasterShapes { get; set; }

        public CustomLayoutsFilterDto CustomLayouts { get; set; }
    }
}

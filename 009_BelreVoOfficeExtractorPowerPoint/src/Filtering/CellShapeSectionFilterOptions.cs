namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    /// <summary>
    /// Cell shape filter options.
    /// </summary>
    public class CellShapeSectionFilterOptions : ShapeSectionFilterOptions
    {
    }
}

/*
 * A document property name and value; Value is typed object, so readers must check its runtime
 * type before casting.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class DocumentProperty
    {
        public string Name { get; set; }
        public object Value { get; set; }
        public DocumentPropertyType? Type { get; set; }
        public bool? LinkToContent { get; set; }
        public string LinkSource { get; set; }
    }
}

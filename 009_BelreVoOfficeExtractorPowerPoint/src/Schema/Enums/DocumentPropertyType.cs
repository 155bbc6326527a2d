/*
 * Lists document property value kinds; Unknown comes first, so it is the default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    public enum DocumentPropertyType
    {
        Unknown,

        Boolean,
        
        Date,

        Float,

        Number,

        String
    }
}

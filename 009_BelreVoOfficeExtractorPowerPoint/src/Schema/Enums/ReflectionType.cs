/*
 * Reflection kinds, numbered implicitly from 0, so Mixed is the default value.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ReflectionFormat.Type.
    /// </summary>
    public enum ReflectionType
    {
        Mixed,
        None,
        /// <summary>
        /// The list runs downward: Type9 is 2 and Type1 is 10.
        /// </summary>
        Type9,
        Type8,
        Type7,
        Type6,
        Type5,
        Type4,
        Type3,
        Type2,
        Type1,
        Unknown
    }
}

/*
 * Names the preset shadow kinds of a shape. Mixed is at 0, so it is the value of any unset field.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ShadowFormat.Type.
    /// </summary>
    public enum ShadowType
    {
        /// <summary>
        /// Default numbering starting at 0; values are mapped by name rather than by the host's
        /// numbers.
        /// </summary>
        Mixed,
        /// <summary>
        /// Because Mixed takes 0, each ShadowN gets the number N: Shadow1 is 1 and Shadow43 is 43.
        /// Inserting a member before them breaks that match.
        /// </summary>
        Shadow1,
        Shadow2,
        Shadow3,
        Shadow4,
        Shadow5,
        Shadow6,
        Shadow7,
        Shadow8,
        Shadow9,
        Shadow10,
        Shadow11,
        Shadow12,
        Shadow13,
        Shadow14,
        Shadow15,
        Shadow16,
        Shadow17,
        Shadow18,
        Shadow19,
        Shadow20,
        Shadow21,
        Shadow22,
        Shadow23,
        Shadow24,
        Shadow25,
        Shadow26,
        Shadow27,
        Shadow28,
        Shadow29,
        Shadow30,
        Shadow31,
        Shadow32,
        Shadow33,
        Shadow34,
        Shadow35,
        Shadow36,
        Shadow37,
        Shadow38,
        Shadow39,
        Shadow40,
        Shadow41,
        Shadow42,
        Shadow43,
        /// <summary>
        /// Unknown comes last at 44, one past Shadow43.
        /// </summary>
        Unknown
    }
}

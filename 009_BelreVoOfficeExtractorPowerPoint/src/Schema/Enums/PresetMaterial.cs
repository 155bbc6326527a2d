/*
 * Names the preset 3-D materials, numbered from 0 in the order written; Mixed is 0 and the
 * default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ThreeDFormat.PresetMaterial.
    /// </summary>
    public enum PresetMaterial
    {
        Mixed,
        Matte,
        Plastic,
        Metal,
        WireFrame,
        Matte2,
        Plastic2,
        Metal2,
        WarmMatte,
        TranslucentPowder,
        Powder,
        DarkEdge,
        SoftEdge,
        Clear,
        Flat,
        SoftMetal,
        /// <summary>
        /// Unknown is numbered 16, after Mixed and the 15 materials.
        /// </summary>
        Unknown
    }
}

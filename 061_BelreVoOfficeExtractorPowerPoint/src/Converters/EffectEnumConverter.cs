/*
 * Maps Office interop effect enums for reflection, shadow type, shadow style, soft edge and preset
 * material onto the extractor's schema enums, so the extracted model does not depend on the
 * interop types. The five static methods are independent, share no state and can be called in any
 * order. Each is a switch over interop members that returns the extractor member with the matching
 * name. A Mixed input maps to the extractor's Mixed. Any member not listed, or an integer cast to
 * the interop enum that matches no member, falls to the default and returns that enum's Unknown,
 * so none of the methods throws for an unexpected value.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using Microsoft.Office.Core;

    /// <summary>
    /// A converter to convert between the InterOp and extractor effect formats
    /// </summary>
    internal static class EffectEnumConverter
    {
        /// <summary>
        /// Converts a interop value for reflection type into the extractor format
        /// </summary>
        /// <param name="reflectionFormatType">The interop format</param>
        /// <returns>The extractor format</returns>
        internal static ReflectionType ConvertReflectionType(MsoReflectionType reflectionFormatType)
        {
            // Cases run from Type9 down to Type1. Each label is a distinct constant, so their
            // order has no effect on which branch is taken.
            switch (reflectionFormatType)
            {
                // Mixed stays separate from Unknown, so a caller can tell a mixed result from an
                // unrecognised one.
                case MsoReflectionType.msoReflectionTypeMixed:
                    return ReflectionType.Mixed;

                // None is matched explicitly, so a shape with no reflection reports None rather
                // than Unknown.
                case MsoReflectionType.msoReflectionTypeNone:
                    return ReflectionType.None;

                // Numbered members map by name rather than by integer value; for example
                // msoReflectionType9 returns ReflectionType.Type9.
                case MsoReflectionType.msoReflectionType9:
                    return ReflectionType.Type9;

                case MsoReflectionType.msoReflectionType8:
                    return ReflectionType.Type8;

                case MsoReflectionType.msoReflectionType7:
                    return ReflectionType.Type7;

                case MsoReflectionType.msoReflectionType6:
                    return ReflectionType.Type6;

                case MsoReflectionType.msoReflectionType5:
                    return ReflectionType.Type5;

                case MsoReflectionType.msoReflectionType4:
                    return ReflectionType.Type4;

                case MsoReflectionType.msoReflectionType3:
                    return ReflectionType.Type3;

                case MsoReflectionType.msoReflectionType2:
                    return ReflectionType.Type2;

                case MsoReflectionType.msoReflectionType1:
                    return ReflectionType.Type1;

                // Anything not matched above becomes Unknown, so the method returns a value for
                // every input.
                default:
                    return ReflectionType.Unknown;
            }
        }

        /// <summary>
        /// Converts a interop value for shadow type into the extractor format
        /// </summary>
        /// <param name="shadowFormatType">The interop format</param>
        /// <returns>The extractor format</returns>
        internal static ShadowType ConvertShadowType(MsoShadowType shadowFormatType)
        {
            // Forty-three numbered shadow presets are mapped one to one, msoShadow1 through
            // msoShadow43, plus Mixed; for example msoShadow17 returns ShadowType.Shadow17.
            switch (shadowFormatType)
            {
                // Unlike the reflection and soft-edge switches, this one has no None case, so only
                // Mixed and the numbered presets get a named result.
                case MsoShadowType.msoShadowMixed:
                    return ShadowType.Mixed;

                case MsoShadowType.msoShadow1:
                    return ShadowType.Shadow1;

                case MsoShadowType.msoShadow2:
                    return ShadowType.Shadow2;

                case MsoShadowType.msoShadow3:
                    return ShadowType.Shadow3;

                case MsoShadowType.msoShadow4:
                    return ShadowType.Shadow4;

                case MsoShadowType.msoShadow5:
                    return ShadowType.Shadow5;

                case MsoShadowType.msoShadow6:
                    return ShadowType.Shadow6;

                case MsoShadowType.msoShadow7:
                    return ShadowType.Shadow7;

                case MsoShadowType.msoShadow8:
                    return ShadowType.Shadow8;

                case MsoShadowType.msoShadow9:
                    return ShadowType.Shadow9;

                case MsoShadowType.msoShadow10:
                    return ShadowType.Shadow10;

                case MsoShadowType.msoShadow11:
                    return ShadowType.Shadow11;

                case MsoShadowType.msoShadow12:
                    return ShadowType.Shadow12;

                case MsoShadowType.msoShadow13:
                    return ShadowType.Shadow13;

                case MsoShadowType.msoShadow14:
                    return ShadowType.Shadow14;

                case MsoShadowType.msoShadow15:
                    return ShadowType.Shadow15;

                case MsoShadowType.msoShadow16:
                    return ShadowType.Shadow16;

                case MsoShadowType.msoShadow17:
                    return ShadowType.Shadow17;

                case MsoShadowType.msoShadow18:
                    return ShadowType.Shadow18;

                case MsoShadowType.msoShadow19:
                    return ShadowType.Shadow19;

                case MsoShadowType.msoShadow20:
                    return ShadowType.Shadow20;

                case MsoShadowType.msoShadow21:
                    return ShadowType.Shadow21;

                case MsoShadowType.msoShadow22:
                    return ShadowType.Shadow22;

                case MsoShadowType.msoShadow23:
                    return ShadowType.Shadow23;

                case MsoShadowType.msoShadow24:
                    return ShadowType.Shadow24;

                case MsoShadowType.msoShadow25:
                    return ShadowType.Shadow25;

                case MsoShadowType.msoShadow26:
                    return ShadowType.Shadow26;

                case MsoShadowType.msoShadow27:
                    return ShadowType.Shadow27;

                case MsoShadowType.msoShadow28:
                    return ShadowType.Shadow28;

                case MsoShadowType.msoShadow29:
                    return ShadowType.Shadow29;

                case MsoShadowType.msoShadow30:
                    return ShadowType.Shadow30;

                case MsoShadowType.msoShadow31:
                    return ShadowType.Shadow31;

                case MsoShadowType.msoShadow32:
                    return ShadowType.Shadow32;

                case MsoShadowType.msoShadow33:
                    return ShadowType.Shadow33;

                case MsoShadowType.msoShadow34:
                    return ShadowType.Shadow34;

                case MsoShadowType.msoShadow35:
                    return ShadowType.Shadow35;

                case MsoShadowType.msoShadow36:
                    return ShadowType.Shadow36;

                case MsoShadowType.msoShadow37:
                    return ShadowType.Shadow37;

                case MsoShadowType.msoShadow38:
                    return ShadowType.Shadow38;

                case MsoShadowType.msoShadow39:
                    return ShadowType.Shadow39;

                case MsoShadowType.msoShadow40:
                    return ShadowType.Shadow40;

                case MsoShadowType.msoShadow41:
                    return ShadowType.Shadow41;

                case MsoShadowType.msoShadow42:
                    return ShadowType.Shadow42;

                case MsoShadowType.msoShadow43:
                    return ShadowType.Shadow43;

                // Any shadow value not listed above, including an integer cast to MsoShadowType
                // that matches no member, is reported as Unknown rather than rejected.
                default:
                    return ShadowType.Unknown;
            }
        }

        /// <summary>
        /// Converts a interop value for shadow style into the extractor format
        /// </summary>
        /// <param name="shadowFormatStyle">The interop format</param>
        /// <returns>The extractor format</returns>
        internal static ShadowStyle ConvertShadowStyle(MsoShadowStyle shadowFormatStyle)
        {
            // Only three members are recognised: Mixed, inner and outer. Every other value returns
            // ShadowStyle.Unknown.
            switch (shadowFormatStyle)
            {
                case MsoShadowStyle.msoShadowStyleMixed:
                    return ShadowStyle.Mixed;

                case MsoShadowStyle.msoShadowStyleInnerShadow:
                    return ShadowStyle.InnerShadow;

                case MsoShadowStyle.msoShadowStyleOuterShadow:
                    return ShadowStyle.OuterShadow;

                default:
                    return ShadowStyle.Unknown;
            }
        }

        /// <summary>
        /// Converts a interop value for soft edge type into the extractor format
        /// </summary>
        /// <param name="type">The interop format</param>
        /// <returns>The extractor format</returns>
        internal static SoftEdgeType ConvertSoftEdgeType(MsoSoftEdgeType type)
        {
            // Soft edges map None and the numbered presets 1 to 6 by name; for example
            // msoSoftEdgeType4 returns SoftEdgeType.Type4.
            switch (type)
            {
                // As in the other methods, Mixed is kept as its own result and is not folded into
                // Unknown.
                case MsoSoftEdgeType.msoSoftEdgeTypeMixed:
                    return SoftEdgeType.Mixed;

                case MsoSoftEdgeType.msoSoftEdgeTypeNone:
                    return SoftEdgeType.None;

                case MsoSoftEdgeType.msoSoftEdgeType1:
                    return SoftEdgeType.Type1;

                case MsoSoftEdgeType.msoSoftEdgeType2:
                    return SoftEdgeType.Type2;

                case MsoSoftEdgeType.msoSoftEdgeType3:
                    return SoftEdgeType.Type3;

                case MsoSoftEdgeType.msoSoftEdgeType4:
                    return SoftEdgeType.Type4;

                case MsoSoftEdgeType.msoSoftEdgeType5:
                    return SoftEdgeType.Type5;

                case MsoSoftEdgeType.msoSoftEdgeType6:
                    return SoftEdgeType.Type6;

                // Any value not listed above, such as an integer cast to MsoSoftEdgeType that
                // matches none of these members, yields Unknown.
                default:
                    return SoftEdgeType.Unknown;
            }
        }

        /// <summary>
        /// Converts a interop value for PresetMaterial into the extractor format
        /// </summary>
        /// <param name="presetMaterial">The interop format</param>
        /// <returns>The extractor format</returns>
        internal static PresetMaterial ConvertPresetMaterial(MsoPresetMaterial presetMaterial)
        {
            // Sixteen interop members are recognised, Mixed plus fifteen materials, each mapped by
            // name to a PresetMaterial member.
            switch (presetMaterial)
            {
                // The interop Mixed member uses the msoPresetMaterial prefix while the materials
                // use msoMaterial. Both map to PresetMaterial members without a prefix.
                case MsoPresetMaterial.msoPresetMaterialMixed:
                    return PresetMaterial.Mixed;

                case MsoPresetMaterial.msoMaterialMatte:
                    return PresetMaterial.Matte;

                case MsoPresetMaterial.msoMaterialPlastic:
                    return PresetMaterial.Plastic;

                case MsoPresetMaterial.msoMaterialMetal:
                    return PresetMaterial.Metal;

                case MsoPresetMaterial.msoMaterialWireFrame:
                    return PresetMaterial.WireFrame;

                // The numbered variants Matte2, Plastic2 and Metal2 map to their own members and
                // are not merged with Matte, Plastic and Metal.
                case MsoPresetMaterial.msoMaterialMatte2:
                    return PresetMaterial.Matte2;

                case MsoPresetMaterial.msoMaterialPlastic2:
                    return PresetMaterial.Plastic2;

                case MsoPresetMaterial.msoMaterialMetal2:
                    return PresetMaterial.Metal2;

                case MsoPresetMaterial.msoMaterialWarmMatte:
                    return PresetMaterial.WarmMatte;

                case MsoPresetMaterial.msoMaterialTranslucentPowder:
                    return PresetMaterial.TranslucentPowder;

                case MsoPresetMaterial.msoMaterialPowder:
                    return PresetMaterial.Powder;

                case MsoPresetMaterial.msoMaterialDarkEdge:
                    return PresetMaterial.DarkEdge;

                case MsoPresetMaterial.msoMaterialSoftEdge:
                    return PresetMaterial.SoftEdge;

                case MsoPresetMaterial.msoMaterialClear:
                    return PresetMaterial.Clear;

                case MsoPresetMaterial.msoMaterialFlat:
                    return PresetMaterial.Flat;

                case MsoPresetMaterial.msoMaterialSoftMetal:
                    return PresetMaterial.SoftMetal;

                // Materials not listed above return Unknown, so callers should treat Unknown as a
                // normal result rather than an error.
                default:
                    return PresetMaterial.Unknown;
            }
        }
    }
}

/*
 * Converts a PowerPoint 3-D format into a schema ThreeD record. Rotation, bevel depth and inset,
 * field of view, contour width, depth, light angle and Z are copied as they are. Preset and bevel
 * enums are mapped through ShapeEnumConverter, and the extrusion and contour colours go through
 * ColorExtractor. The three tri-state flags become booleans. A null input, or an exception from
 * any property read, returns null.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;

using Microsoft.Office.Core;

using ComMsoTriState = Microsoft.Office.Core.MsoTriState;
using ComThreeDFormat = Microsoft.Office.Interop.PowerPoint.ThreeDFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
  internal static class ThreeDExtractor
  {
    public static ThreeD Extract(ComThreeDFormat threeDFormat)
    {
      try
      {
        if (threeDFormat == null)
        {
          return null;
        }

        // A tri-state flag counts as true only when it equals msoTrue. Any other value, such as
        // msoFalse or msoTriStateMixed, becomes false, so a mixed Visible or Perspective setting
        // is reported as false rather than as unknown.
        return new ThreeD
        {
          RotationX         = threeDFormat.RotationX,
          RotationY         = threeDFormat.RotationY,
          RotationZ         = threeDFormat.RotationZ,
          ExtrusionColor    = ColorExtractor.ExtractColorFormat(threeDFormat.ExtrusionColor),
          ExtrusionColorType = ShapeEnumConverter.ConvertExtrusionColorType(threeDFormat.ExtrusionColorType),
          BevelBottomDepth = threeDFormat.BevelBottomDepth,
          BevelBottomInset = threeDFormat.BevelBottomInset,
          BevelBottomType  = ShapeEnumConverter.ConvertBevelType(threeDFormat.BevelBottomType),
          BevelTopDepth    = threeDFormat.BevelTopDepth,
          BevelTopInset    = threeDFormat.BevelTopInset,
          BevelTopType     = ShapeEnumConverter.ConvertBevelType(threeDFormat.BevelTopType),
          FieldOfView      = threeDFormat.FieldOfView,
          ContourWidth     = threeDFormat.ContourWidth,
          Depth            = threeDFormat.Depth,
          LightAngle       = threeDFormat.LightAngle,
          Z                = threeDFormat.Z,
          PresetCamera     = ShapeEnumConverter.ConvertPresetCamera(threeDFormat.PresetCamera),
          PresetExtrusionDirection = ShapeEnumConverter.ConvertPresetExtrusionDirection(threeDFormat
                                                                                          .PresetExtrusionDirection),
          PresetLighting = ShapeEnumConverter.ConvertPresetLighting(threeDFormat.PresetLighting),
          PresetLightingDirection = ShapeEnumConverter.ConvertPresetLightingDirection(threeDFormat
                                                                                        .PresetLightingDirection),
          PresetLightingSoftness = ShapeEnumConverter.ConvertPresetLightingSoftness(threeDFormat.PresetLightingSoftness),
          PresetMaterial         = ShapeEnumConverter.ConvertPresetMaterial(threeDFormat.PresetMaterial),
          PresetThreeDFormat     = ShapeEnumConverter.ConvertPresetThreeDFormat(threeDFormat.PresetThreeDFormat),
          Perspective            = threeDFormat.Perspective == ComMsoTriState.msoTrue,
          ContourColor           = ColorExtractor.ExtractColorFormat(threeDFormat.ContourColor),
          Visible                = threeDFormat.Visible     == ComMsoTriState.msoTrue,
          ProjectText            = threeDFormat.ProjectText   == ComMsoTriState.msoTrue
        };
      }
      catch
      {
        // The record is assigned only after every property read and conversion in the initializer
        // succeeds. A single failing read, whether from COM, a converter or ColorExtractor,
        // therefore discards all values gathered so far and yields null.
        return null;
      }
    }
  }
}

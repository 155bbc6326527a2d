using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using ColorFormat = Microsoft.Office.Interop.PowerPoint.ColorFormat;
using CoreColorFormat = Microsoft.Office.Core.ColorFormat;
using OEIPPT = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using OEIPPTEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using CoreShadowFormat = Microsoft.Office.Core.ShadowFormat;
using ShadowFormat = Microsoft.Office.Interop.PowerPoint.ShadowFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The shadow format definition.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Core.V2.Schema.ShadowFormat), typeof(ShadowFormatQuery))]
    public static class ShadowFormatDefinition
    {
        /// <summary>
        /// Gets a value that indicates whether the shadow is visible.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The visible.</returns>
        public static bool? Visible(ShadowFormat sf)
        {
            // This overload reads the PowerPoint interop shadow; the overload below reads the
            // Office core shadow. Both must stay in step so the same shape yields the same result
            // through either type.
            if(!SafeAccessor.TryGet(() => sf.Visible, out MsoTriState val))
                return null;
            
            // Only msoTrue maps to true, so a mixed or toggle state reads as not visible.
            return val == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets a value that indicates whether the shadow is visible.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The visible.</returns>
        public static bool? Visible(CoreShadowFormat sf)
        {
            // This is the core ShadowFormat variant. Its read is guarded the same way, and a
            // throwing property yields null.
            if(!SafeAccessor.TryGet(() => sf.Visible, out MsoTriState val))
                return null;
            
            return val == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets the shadow style.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The shadow style.</returns>
        public static OEIPPTEnums.ShadowStyle? Style(ShadowFormat sf)
        {
            // The shadow style read is guarded, and a failed read returns null instead of passing
            // a default value to the converter.
            if(!SafeAccessor.TryGet(() => sf.Style, out MsoShadowStyle val))
                return null;
            
            // Both shadow overloads send their values through the same effect converter, so adding
            // a new style mapping changes both results.
            return OEIPPT.EffectEnumConverter.ConvertShadowStyle(val);
        }

        /// <summary>
        /// Gets the shadow style.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The shadow style.</returns>
        public static OEIPPTEnums.ShadowStyle? Style(CoreShadowFormat sf)
        {
            // This mirrors the PowerPoint overload for the core shadow type; keep the two
            // conversions identical.
            if(!SafeAccessor.TryGet(() => sf.Style, out MsoShadowStyle val))
                return null;
            
            return OEIPPT.EffectEnumConverter.ConvertShadowStyle(val);
        }

        /// <summary>
        /// Gets a value that represents the type of shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The shadow type.</returns>
        public static OEIPPTEnums.ShadowType? Type(ShadowFormat sf)
        {
            // The shadow type may be unreadable for some shadows; in that case the method yields
            // null.
            if(!SafeAccessor.TryGet(() => sf.Type, out MsoShadowType val))
                return null;
            
            return OEIPPT.EffectEnumConverter.ConvertShadowType(val);
        }

        /// <summary>
        /// Gets a value that represents the type of shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The shadow type.</returns>
        public static OEIPPTEnums.ShadowType? Type(CoreShadowFormat sf)
        {
            // This is the core variant of the type read, and it is converted with the same mapping
            // as the PowerPoint overload.
            if(!SafeAccessor.TryGet(() => sf.Type, out MsoShadowType val))
                return null;
            
            return OEIPPT.EffectEnumConverter.ConvertShadowType(val);
        }
        /// <summary>
        /// Gets the transparency of a shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The transparency.</returns>
        public static float? Transparency(ShadowFormat sf)
            => sf.Transparency;
        /// <summary>
        /// Gets the transparency of a shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The transparency.</returns>
        public static float? Transparency(CoreShadowFormat sf)
            => sf.Transparency;
        
        /// <summary>
        /// Gets a value that represents the size of the shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The size.</returns>
        public static float? Size(ShadowFormat sf)
            => sf.Size;
        
        /// <summary>
        /// Gets a value that represents the size of the shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The size.</returns>
        public static float? Size(CoreShadowFormat sf)
            => sf.Size;

        /// <summary>
        /// Gets a value that represents the amount the edges of the shadow are blurred.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The blur.</returns>
        public static float? Blur(ShadowFormat sf)
            => sf.Blur;
        
        /// <summary>
        /// Gets a value that represents the amount the edges of the shadow are blurred.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The blur.</returns>
        public static float? Blur(CoreShadowFormat sf)
            => sf.Blur;
        
        /// <summary>
        /// Gets a value that represents the horizontal offset for the shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The offset x.</returns>
        public static float? OffsetX(ShadowFormat sf)
            => sf.OffsetX;
        
        /// <summary>
        /// Gets a value that represents the horizontal offset for the shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The offset x.</returns>
        public static float? OffsetX(CoreShadowFormat sf)
            => sf.OffsetX;

        /// <summary>
        /// Gets a value that represents the vertical offset for the shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The offset y.</returns>
        public static float? OffsetY(ShadowFormat sf)
            => sf.OffsetY;
        
        /// <summary>
        /// Gets a value that represents the vertical offset for the shadow.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The offset y.</returns>
        public static float? OffsetY(CoreShadowFormat sf)
            => sf.OffsetY;
        /// <summary>
        /// Gets a value that indicates whether the shadow rotates with the shape.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The rotate with shape.</returns>
        public static bool? RotateWithShape(ShadowFormat sf)
        {
            // RotateWithShape is not available on every shadow, so the read is guarded and a
            // failure becomes null.
            if(!SafeAccessor.TryGet(() => sf.RotateWithShape, out MsoTriState val))
                return null;
            
            // Any value other than msoTrue is reported as false.
            return val == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets a value that indicates whether the shadow rotates with the shape.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The rotate with shape.</returns>
        public static bool? RotateWithShape(CoreShadowFormat sf)
        {
            // The core overload is handled the same way as the PowerPoint overload, so both report
            // a mixed state as false.
            if(!SafeAccessor.TryGet(() => sf.RotateWithShape, out MsoTriState val))
                return null;
            
            return val == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets a value that indicates whether the shadow is obscured by the shape.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The obscured.</returns>
        public static bool? Obscured(ShadowFormat sf)
        {
            // Obscured is read through the safe accessor; a property that cannot be read yields
            // null.
            if(!SafeAccessor.TryGet(() => sf.Obscured, out MsoTriState val))
                return null;
            
            return val == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets a value that indicates whether the shadow is obscured by the shape.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The obscured.</returns>
        public static bool? Obscured(CoreShadowFormat sf)
        {
            // The core variant keeps the same null-on-failure rule as the PowerPoint overload.
            if(!SafeAccessor.TryGet(() => sf.Obscured, out MsoTriState val))
                return null;
            
            return val == MsoTriState.msoTrue;
        }
        /// <summary>
        /// Gets the foreground color of the specified shadow as a ColorFormat object.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The color format.</returns>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static ColorFormat ForeColor(ShadowFormat sf)
            => sf.ForeColor;

        /// <summary>
        /// Gets the foreground color of the specified shadow as a ColorFormat object.
        /// Not all Shadow Format attributes are definition on all shadow types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="sf">The shadow format.</param>
        /// <returns>The color format.</returns>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static CoreColorFormat ForeColor(CoreShadowFormat sf)
            => sf.ForeColor;
    }
}

using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Microsoft.Office.Core;
/// <summary>
/// Interface ColorFormat
/// </summary>
[ComImport]
[DefaultMember("RGB")]
[Guid("000C0312-0000-0000-C000-000000000046")]
[TypeIdentifier]
public interface ColorFormat : _IMsoDispObj {
    /// <summary>
    /// Gets or sets the RGB.
    /// </summary>
    /// <value>The RGB.</value>
    [DispId(0)]
    int RGB {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets the type.
    /// </summary>
    /// <value>The type.</value>
    [DispId(101)]
    MsoColorType Type {
        // Type is get only. It reports what kind of color is set and cannot be assigned.
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(101)]
        get;
    }
    /// <summary>
    /// Gets or sets the tint and shade.
    /// </summary>
    /// <value>The tint and shade.</value>
    [DispId(103)]
    float TintAndShade {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(103)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(103)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the object theme color.
    /// </summary>
    /// <value>The object theme color.</value>
    [DispId(104)]
    MsoThemeColorIndex ObjectThemeColor {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(104)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(104)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the brightness.
    /// </summary>
    /// <value>The brightness.</value>
    [DispId(105)]
    float Brightness {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(105)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(105)]
        [param: In]
        set;
    }
}

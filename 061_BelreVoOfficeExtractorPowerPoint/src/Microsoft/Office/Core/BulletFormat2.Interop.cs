using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Microsoft.Office.Core;
/// <summary>
/// Interface BulletFormat2
/// </summary>
[ComImport]
[Guid("000C03B9-0000-0000-C000-000000000046")]
[TypeIdentifier]
public interface BulletFormat2 : _IMsoDispObj {
    /// <summary>
    /// Gets the character.
    /// </summary>
    /// <value>The character.</value>
    [DispId(2)]
    int Character {
        // Get and set must carry the same dispatch id as the property.
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(2)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(2)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets the font.
    /// </summary>
    /// <value>The font.</value>
    [DispId(3)]
    Font2 Font {
        // The returned font is marshalled as a COM interface pointer.
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(3)]
        [return: MarshalAs(UnmanagedType.Interface)]
        get;
    }
    /// <summary>
    /// Gets the number.
    /// </summary>
    /// <value>The number.</value>
    [DispId(4)]
    int Number {
        // Number is get only, so there is no setter for this dispatch id.
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(4)]
        get;
    }
    /// <summary>
    /// Gets or sets the size of the relative.
    /// </summary>
    /// <value>The size of the relative.</value>
    [DispId(6)]
    float RelativeSize {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(6)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(6)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the start value.
    /// </summary>
    /// <value>The start value.</value>
    [DispId(7)]
    int StartValue {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(7)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(7)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the style.
    /// </summary>
    /// <value>The style.</value>
    [DispId(8)]
    MsoNumberedBulletStyle Style {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(8)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(8)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the type.
    /// </summary>
    /// <value>The type.</value>
    [DispId(9)]
    MsoBulletType Type {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(9)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(9)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the use text color.
    /// </summary>
    /// <value>The use text color.</value>
    [DispId(10)]
    MsoTriState UseTextColor {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(10)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(10)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the use text font.
    /// </summary>
    /// <value>The use text font.</value>
    [DispId(11)]
    MsoTriState UseTextFont {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(11)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(11)]
        [param: In]
        set;
    }
    /// <summary>
    /// Gets or sets the visible.
    /// </summary>
    /// <value>The visible.</value>
    [DispId(12)]
    MsoTriState Visible {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(12)]
        get;
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(12)]
        [param: In]
        set;
    }
}

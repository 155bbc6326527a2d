namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The host hands this object to the component through the MelsaTorController setter; both
    /// members are read-only from this side.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("AD17A3F7-09B2-4BA4-85E7-2722F929FDA6"), ComImport]
    public interface IMelsaTorController
    {
        [DispId(0x60010000)]
        string Caption { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        /// <summary>
        /// Returns a VARIANT, so the caller must check the runtime type of the value.
        /// </summary>
        [IndexerName("Property"), DispId(0x60010001)]
        object this[[In] ComponentProperties_t prop] { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Struct)] get; }
    }
}

/*
 * Defines a handler delegate that takes one argument marshaled as a COM VARIANT.
 */
namespace BelreVo.Interop.MidaTia
{
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    public delegate void _ISelectionAPIEvents_RemovedValuesEventHandler([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object varOut);
}

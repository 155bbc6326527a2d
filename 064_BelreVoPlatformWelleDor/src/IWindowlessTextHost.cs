/*
 * Declares the COM interface through which native code drives a WPF text editor: reading and
 * replacing its text, rescaling its font, placing it in device pixels, and showing or hiding it.
 */
using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    [ComImport]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    [GuidAttribute("9A873F0E-B57A-40D0-B750-2EDA7FA63051")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)]
    internal interface IWindowlessTextHost
    {
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetText();

        void SetText([MarshalAs(UnmanagedType.BStr)] string text);

        void SetFontScale(double fontScale);

        void SetWindowPos(
            int left,
            int top,
            int width,
            int height);

        void Show();

        void Hide();
    }
}

/*
 * Declares the sequential native layouts exchanged over the windowless interfaces: the font record
 * returned by IWindowlessTextBox.GetLogFontW and the four-edge rectangle returned by GetBounds.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    internal struct LOGFONT
    {
        public int lfHeight;
        public int lfWidth;
        public int lfEscapement;
        public int lfOrientation;
        public int lfWeight;
        public byte lfItalic;
        public byte lfUnderline;
        public byte lfStrikeOut;
        public byte lfCharSet;
        public byte lfOutPrecision;
        public byte lfClipPrecision;
        public byte lfQuality;
        public byte lfPitchAndFamily;
        /// <summary>
        /// ByValTStr embeds a fixed 32-character buffer inline, and CharSet.Auto selects wide
        /// characters on Windows.
        /// </summary>
        [MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string lfFaceName;
    }

    /// <summary>
    /// RECT structure required by WindowlessControl.
    /// </summary>
    internal struct RECT
    {
        public Int32 Left;
        public Int32 Top;
        public Int32 Right;
        public Int32 Bottom;
    }
}

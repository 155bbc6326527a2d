/*
 * Creates the multibyte chart COM object from its CLSID. It then casts the object through the
 * multibyte WelleDor interface to the Unicode one that the base class stores, and builds the
 * rendering host.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.WelleDor
{
    [Browsable(false), EditorBrowsable(EditorBrowsableState.Never), Obsolete("Usage of the WelleDorUnicode control is prefered going forward")]
    [WelleDorDesignImage("pbf_gray.bmp")]
    public sealed partial class WelleDorMultibyte : WelleDorBase
    {
        public WelleDorMultibyte()
        {
            if (!DesignerProperties.GetIsInDesignMode(this))
            {
                // If the created object lacks either interface, the cast throws
                // InvalidCastException.
                InitializeChart((BelreVo.Interop.WelleDorUnicode.WelleDor)(BelreVo.Interop.WelleDor.WelleDor)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("12759365-C6B8-11D2-9763-0080C7ED10DA"))));
            }

            // In design mode no chart exists, and this call shows the placeholder image from the
            // class attribute.
            InitializeHost();
        }
    }
}

using System.Windows;
using SDMUtilities.Models;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// Class that represents the Documents.py :: Hresults class
    /// </summary>
    public sealed class Hresults
    {
        /// <summary> S_OK</summary>
        public const int SOk = unchecked((int)0x00000);

        /// <summary> S_FALSE</summary>
        public const int SFalse = unchecked((int)0x00001);

        /// <summary>The E_NOTIMPL</summary>
        public const int ENotimpl = unchecked((int)0x80004001);

        /// <summary>
        /// The unchecked casts let values with the high bit set, such as 0x80004001, be stored as
        /// negative int HRESULTs.
        /// </summary>
        public const int OleELast = unchecked((int)0x800401FF);

        /// <summary> OLECMDERR_E_FIRST</summary>
        public const int OlecmderrEFirst = unchecked((int)0x80040100);

        /// <summary> OLECMDERR_E_NOTSUPPORTED</summary>
        public const int OlecmderrENotsupported = unchecked((int)0x80040100);
        /// <summary> OLECMDERR_E_UNKNOWNGROUP</summary>
        public const int OlecmderrEUnknowngroup = unchecked((int)0x80040104);

    }

    /// <summary>The HRESULTs the browser host answers with, under the names its OLE callbacks use.</summary>
    public static class Constants
    {
        public static readonly uint SOK = unchecked((uint)Hresults.SOk);

        public static readonly uint EINOTIMPL = unchecked((uint)Hresults.ENotimpl);
    }

    /// <summary>The OLE command results and ids the browser host's command target uses.</summary>
    public static class OLEConstants
    {
        public static readonly uint OLECMDERR_E_NOTSUPPORTED = unchecked((uint)Hresults.OlecmderrENotsupported);

        public static readonly uint OLECMDERR_E_UNKNOWNGROUP = unchecked((uint)Hresults.OlecmderrEUnknowngroup);

        /// <summary>OLECMDID_SHOWSCRIPTERROR: the page reports a script error.</summary>
        public static readonly uint OLECMDID_SHOWSCRIPTERROR = 40;
    }
}

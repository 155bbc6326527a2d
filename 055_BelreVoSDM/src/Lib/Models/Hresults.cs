using System.Windows;
using SDMUtilities.Interop;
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
}

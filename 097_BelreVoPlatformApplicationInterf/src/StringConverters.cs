/*
 * Declares a two-way string conversion contract, along with enums for British currency units and
 * broadcast menu items and modes.
 */
using System;

namespace BelreVo.Platform.ApplicationInterface
{
    public interface IStringConverter
    {
        bool ToString( object obj, out string str );

        bool FromString( string str, out object obj );
    }

    public enum BritishCurrencyUnit
    {
        Pounds,
        Pence
    }

    /// <summary>
    /// Each item is a distinct bit so items can be combined, while BroadcastMode encodes
    /// SendAndReceive as Send | Receive, which equals 3.
    /// </summary>
    [Flags]
    internal enum BroadcastMenuItem
    {
        None = 0x0,
        Receive = 0x1,
        SendAndReceive = 0x2,
        Send = 0x4,
        Off = 0x8,
    }

    public enum BroadcastMode
    {
        Off = 0,
        Send = 1,
        Receive = 2,
        SendAndReceive = Send | Receive,
    }
}

/*
 * Maps a raw symbol list to a filtered list of symbols.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    public interface BroadcastSymbolsFilter
    {
        IList<string> FilterSymbols(IList<string> rawSymbols);
    }
}

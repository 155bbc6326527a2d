/*
 * Takes range addresses as strings plus an Action to run, returning nothing.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    public interface ITemporaryRangesSelector
    {
        void SelectRanges(IEnumerable<string> addresses, Action action);
    }
}

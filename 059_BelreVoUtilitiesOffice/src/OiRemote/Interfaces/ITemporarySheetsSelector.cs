/*
 * Takes sheet names as strings plus an Action to run, returning nothing.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    public interface ITemporarySheetsSelector
    {
        void SelectSheetsByName(IEnumerable<string> sheetNames, Action action);
    }
}

/*
 * Resolves an input range relative to a formula cell, using either an R1C1 or an A1 address
 * string.
 */
using System;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex
{
  public interface IRangeGetter
  {
    Excel.Range GetInputRangeUsingR1C1Address(Excel.Range formulaCell, string r1C1Address);

    Excel.Range GetInputRangeUsingA1Address(Excel.Range formulaCell, string a1Address);

  }
}

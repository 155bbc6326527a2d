/*
 * Captures a formula cell's Value2 once, at construction, and passes each ICoiEvent to a delegate
 * supplied by the caller, returning that delegate's string result. The class adds no processing of
 * its own.
 */
using System;
using BelreVo.Interop.CoiDirector;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex.Audit
{
    internal class CydaDexAuditor
    {
        readonly Func<ICoiEvent, string> _processAuditableTable;

        public readonly string FormulaResult;

        public CydaDexAuditor(Range formulaCell, Func<ICoiEvent, string> processAuditableTableDelegate)
        {
            FormulaResult = formulaCell.Value2;
            _processAuditableTable = processAuditableTableDelegate;
        }

        public object ProcessAuditableCydaDex(ICoiEvent coiEvent)
        {
            return _processAuditableTable.Invoke(coiEvent);
        }
    }
}

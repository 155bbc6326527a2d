using BelreVo.Interop.CoiDirector;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex.Audit
{
    /// <summary>
    /// A CYDADEX formula read for the audit of one cell of its output: its table is requested in
    /// audit mode.
    /// </summary>
    public class AuditableCydaDexFormula : CydaDexFormula
    {
        public AuditableCydaDexFormula(Range formulaCell, Range auditCell, ICoiEvent udfEvent)
            : base(formulaCell, udfEvent)
        {
            AuditCell = auditCell;
        }

        /// <summary>
        /// The cell of the table's output that is audited.
        /// </summary>
        public Range AuditCell { get; }

        public override TableFormulaType Type => TableFormulaType.AuditableCydaDex;
    }
}
